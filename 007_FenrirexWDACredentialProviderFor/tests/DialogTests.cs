using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Xunit;

namespace Fenrirex.WDA.CredentialProvider.Forms.Tests
{
    /// <summary>
    /// The test classes share one collection, so they run one at a time (the agent's pipes are one
    /// socket path per machine), and its fixture points the run folder and Mono's machine registry
    /// at folders of this test project before any test reads them.
    /// </summary>
    [CollectionDefinition("Agent")]
    public class AgentCollection : ICollectionFixture<TestMachine>
    {
    }

    public class TestMachine
    {
        public TestMachine()
        {
            string run = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "run");
            if (Directory.Exists(run)) Directory.Delete(run, true);
            Environment.SetEnvironmentVariable("FENRIREX_RUN", run);
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(run, "registry"));
        }
    }

    /// <summary>
    /// The desktop agent service started as the README starts it (wda.sh), its one Authentication
    /// Server at a port where nothing listens; stopped when the class's tests are done.
    /// </summary>
    public sealed class RunningAgent : IDisposable
    {
        private readonly Process _service;

        public RunningAgent()
        {
            var unused = new TcpListener(IPAddress.Loopback, 0);
            unused.Start();
            unused.Stop();
            using (var policy = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Policies\Fenrirex\Windows Desktop Agent"))
            {
                policy.SetValue("FenrirexServerNames", "localhost");
                policy.SetValue("FenrirexServerPort", ((IPEndPoint)unused.LocalEndpoint).Port.ToString());
            }
            string checkout = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."));
            _service = Process.Start(new ProcessStartInfo("bash", Path.Combine(checkout, "002_FenrirexWDAService/wda.sh")) { UseShellExecute = false });
            var started = Stopwatch.StartNew();
            while (new ServiceNamedPipe().ServiceOperational() == 0)
            {
                if (_service.HasExited || started.Elapsed > TimeSpan.FromSeconds(90)) throw new TimeoutException("The agent service did not open its pipe.");
                Thread.Sleep(500);
            }
            // Mono writes a process's registry changes (the providers wda.sh registers) to disk 3
            // seconds after they are made.
            Thread.Sleep(4000);
        }

        public void Dispose()
        {
            if (!_service.HasExited) _service.Kill();
            _service.WaitForExit();
        }
    }

    /// <summary>
    /// Before any dialog shows, Common checks that the agent and both its channels answer;
    /// every dialog's buttons follow those two flags.
    /// </summary>
    [Collection("Agent")]
    public class RunningAgentTests : IClassFixture<RunningAgent>
    {
        [Fact]
        public void BothChannelsOfTheRunningAgentAreFoundOperational()
        {
            Common.InitialiseNamedPipe();

            Assert.True(Common.DlaChannelOperational);
            Assert.True(Common.FidoChannelOperational);
        }
    }

    [Collection("Agent")]
    public class StoppedAgentTests
    {
        [Fact]
        public void WithNoAgentNeitherChannelIsOperational()
        {
            Common.InitialiseNamedPipe();

            Assert.False(Common.DlaChannelOperational);
            Assert.False(Common.FidoChannelOperational);
        }
    }

    /// <summary>
    /// The device ID a user types for a phone: the add-device dialog enables Save only
    /// for 16 digits that pass Common's Luhn check.
    /// </summary>
    [Collection("Agent")]
    public class DeviceIdTests
    {
        [Fact]
        public void ADeviceIdWithAWrongCheckDigitIsRefused()
        {
            Assert.True(Common.PassesLuhnCheck("4539578763621486"));
            Assert.False(Common.PassesLuhnCheck("4539578763621487"));
            Assert.False(Common.PassesLuhnCheck("4539578763612486"));
        }
    }
}
