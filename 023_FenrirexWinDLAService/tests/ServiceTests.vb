Imports System.IO
Imports Xunit

''' <summary>
''' The service as mono-service runs it (windla.sh), called through the COM class: start-up and
''' stop, the safe-mode logon set-up, the directory sync timer and the installer.
''' </summary>
<Collection("WinDLA")>
Public Class ServiceTests

    ''' <summary>
    ''' xUnit passes the WinDLA collection's single fixture to every test class in that collection,
    ''' so all of these tests drive one shared machine and see each other's service state.
    ''' </summary>
    Private ReadOnly _machine As WinDLAMachine

    Public Sub New(machine As WinDLAMachine)
        _machine = machine
    End Sub

    Private Shared ReadOnly Property Logs As String
        Get
            ' The service's log folder lies under the run folder named by FENRIREX_RUN.
            Return Path.Combine(Environ("FENRIREX_RUN"), "windla", "logs")
        End Get
    End Property

    <Fact>
    Public Sub StartSetsUpTheEventSourceTheLogAndSafeModeLogonsAndStopClosesTheEndpoint()
        _machine.Online()
        ' Mono writes the service's registry changes to disk 3 seconds after it makes them.
        Threading.Thread.Sleep(4000)

        Assert.True(EventLog.SourceExists("Fenrirex Windows Desktop Logon Agent"))
        ' Safe mode reads a service's entry under both the Minimal and the Network keys, and each
        ' entry must have "Service" as its default value.
        Using minimal = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("System\CurrentControlSet\Control\Safeboot\Minimal\WinDLA"),
              network = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("System\CurrentControlSet\Control\Safeboot\Network\WinDLA"),
              providers = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers")
            Assert.Equal("Service", minimal.GetValue(""))
            Assert.Equal("Service", network.GetValue(""))
            Assert.Equal(1, providers.GetValue("ProhibitFallbacks"))
        End Using
        _machine.Stop()
        ' After Stop, the COM bridge must report the service as not operational, which it does
        ' with 0.
        Assert.Equal(0, WinDLAMachine.Bridge(Function(b) b.ServiceOperational()))
        ' Several service logs can exist from earlier starts, so the one written last is taken as
        ' the log of this run.
        Dim serviceLog = Directory.GetFiles(Logs, "WinDLAService-*.log").OrderBy(Function(name) File.GetLastWriteTime(name)).Last()
        Assert.Contains("Fenrirex Windows Desktop Logon Agent Service has STOPPED.", File.ReadAllText(serviceLog))
    End Sub

    <Fact>
    Public Sub TheDirectorySyncAtStartRefreshesTheCachedUsers()
        _machine.Offline()
        ' The legacy user is written with a grid size of 10 while the service is offline. That
        ' value can only become visible through the bridge once the startup sync has refreshed the
        ' cached user.
        _machine.AddLegacyUser(gridSize:=10)
        Try
            _machine.Online()
            ' The sync runs beside the start; the user is read from the cache until it has run.
            Dim started = Stopwatch.StartNew()
            ' The loop polls every half second until the bridge reports size 10, and it fails once
            ' 60 seconds have passed.
            While WinDLAMachine.Bridge(Function(b) b.GetUserPatternChangeGridSize(WinDLAMachine.User)) <> 10
                Assert.True(started.Elapsed < TimeSpan.FromSeconds(60), "The cached user was not refreshed.")
                Threading.Thread.Sleep(500)
            End While
        Finally
            ' Finally re-adds the legacy user with its default grid size, even when the wait
            ' fails, so later tests in the shared collection do not see size 10.
            _machine.AddLegacyUser()
        End Try
    End Sub

    <Fact>
    Public Sub TheInstallerRunsItsStepsUnderInstallUtil()
        Dim program = Path.Combine(_machine.Checkout, "023_FenrirexWinDLAService/src/bin/Debug/net48")
        ' installutil runs under mono from the service's build folder, with its output redirected
        ' so it can be inspected.
        Using installUtil = Process.Start(New ProcessStartInfo("mono", "/usr/lib/mono/4.5/installutil.exe FenrirexWinDLAService.exe") With {
                .WorkingDirectory = program, .UseShellExecute = False, .RedirectStandardOutput = True})
            ' All of the output is read before WaitForExit. Waiting first could block for good
            ' once the redirected pipe fills, because the child process would stall on its writes.
            Dim output = installUtil.StandardOutput.ReadToEnd()
            installUtil.WaitForExit()
            Assert.Equal(0, installUtil.ExitCode)
            ' Exit code 0 alone does not show that the install ran through to the end. OnCommitted
            ' in the output shows that the commit step ran.
            Assert.Contains("OnCommitted", output)
        End Using
    End Sub

End Class
