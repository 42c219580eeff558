using System.Reflection;
using CliWrap.Exceptions;
using Xunit;

namespace Fenrirex.DomainControllerAgent.Service.Tests;

/// <summary>
/// The install and uninstall command through Windows' sc, here the stand-in stubs/sc, which
/// keeps its service table and the commands it was asked in a folder of this test.
/// </summary>
[Collection("Machine")]
public class InstallTests : IDisposable
{
    private readonly string _run = Path.Combine(Path.GetTempPath(), "dca-sc-" + Guid.NewGuid().ToString("N"));
    private readonly string _previousRun = Environment.GetEnvironmentVariable("FENRIREX_RUN");
    private readonly string _previousPath = Environment.GetEnvironmentVariable("PATH");

    public InstallTests()
    {
        Environment.SetEnvironmentVariable("PATH", Path.Combine(Machine.Root, "stubs", "sc") + ":" + _previousPath);
        Environment.SetEnvironmentVariable("FENRIREX_RUN", _run);
    }

    public void Dispose()
    {
        Environment.SetEnvironmentVariable("PATH", _previousPath);
        Environment.SetEnvironmentVariable("FENRIREX_RUN", _previousRun);
        Directory.Delete(_run, true);
    }

    private static Task Program(string command) =>
        (Task)typeof(Service).Assembly.GetType("Fenrirex.DomainControllerAgent.Service.Program")
            .GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, [new[] { command }]);

    private string Services(string name) => Path.Combine(_run, "services", name);

    [Fact]
    public async Task InstallCreatesDescribesAndStartsTheService_UninstallStopsAndDeletesIt()
    {
        await Program("/Install");

        var service = File.ReadAllLines(Services("FenrirexDCA"));
        Assert.Contains("binPath=" + Path.Combine(AppContext.BaseDirectory, "DomainControllerAgentService.exe"), service);
        Assert.Contains("start=auto", service);
        Assert.Contains("displayname=BrataTix Domain Controller Agent", service);
        Assert.Contains(service, line => line.StartsWith("description=This service manages AD Password policy"));
        Assert.Contains("state=RUNNING", service);

        await Program("/Uninstall");

        Assert.False(File.Exists(Services("FenrirexDCA")));
        Assert.Equal(["create", "description", "start", "query", "stop", "delete"], File.ReadAllLines(Services("sc.log")).Select(line => line.Split(' ')[0]));
    }

    [Fact]
    public async Task InstallingTwiceFailsOnCreate_AndUninstallingWhatIsGoneFailsOnDelete()
    {
        await Program("/Install");
        await Assert.ThrowsAsync<CommandExecutionException>(() => Program("/Install"));
        Assert.Equal("create", File.ReadAllLines(Services("sc.log")).Last().Split(' ')[0]);

        await Program("/Uninstall");
        await Assert.ThrowsAsync<CommandExecutionException>(() => Program("/Uninstall"));
        // The service was not running, so uninstalling asked no stop.
        Assert.Equal(["query", "delete"], File.ReadAllLines(Services("sc.log")).Skip(7).Select(line => line.Split(' ')[0]));
    }
}
