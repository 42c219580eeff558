using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Threading;
using Fenrirex.WDA.CredentialProvider.Example;
using Fenrirex.WDA.CredentialProvider.Interop;
using Xunit;

namespace Fenrirex.WDA.CredentialProvider.Tests
{
    /// <summary>
    /// The test classes share one collection, so they run one at a time (the agent's pipes are one
    /// socket path per machine); its fixture points the run folder and Mono's registry at a folder
    /// of this test project before anything reads them.
    /// </summary>
    [CollectionDefinition("Agent")]
    public class AgentCollection : ICollectionFixture<TestMachine>
    {
    }

    public class TestMachine
    {
        public const string PolicyPath = @"SOFTWARE\Policies\Fenrirex\Windows Desktop Agent";

        public TestMachine()
        {
            var run = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "run");
            if (System.IO.Directory.Exists(run))
                System.IO.Directory.Delete(run, true);
            Environment.SetEnvironmentVariable("FENRIREX_RUN", run);
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(run, "registry"));
        }

        /// <summary>
        /// Sets a group policy value until the returned object is disposed; the provider reads
        /// policy when it is created.
        /// </summary>
        public static IDisposable Policy(string name, object value)
        {
            using (var key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(PolicyPath))
                key.SetValue(name, value);
            return new Reset(name);
        }

        private sealed class Reset : IDisposable
        {
            private readonly string _name;
            public Reset(string name) => _name = name;
            public void Dispose()
            {
                using (var key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(PolicyPath))
                    key.DeleteValue(_name, false);
            }
        }
    }

    /// <summary>
    /// The agent service started as the README starts it (wda.sh), with local accounts allowed
    /// and its one Authentication Server at a port where nothing listens. Stopped when the class's
    /// tests are done.
    /// </summary>
    public sealed class RunningAgent : IDisposable
    {
        private readonly Process _service;

        public RunningAgent()
        {
            var unused = new TcpListener(IPAddress.Loopback, 0);
            unused.Start();
            unused.Stop();
            using (var policy = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(TestMachine.PolicyPath))
            {
                policy.SetValue("FenrirexServerNames", "localhost");
                policy.SetValue("FenrirexServerPort", ((IPEndPoint)unused.LocalEndpoint).Port.ToString());
                policy.SetValue("AllowLocalSAMAccounts", 1);
            }
            // Mono writes a process's registry changes to disk 3 seconds after they are made.
            Thread.Sleep(4000);
            var checkout = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."));
            _service = Process.Start(new ProcessStartInfo("bash", Path.Combine(checkout, "002_FenrirexWDAService/wda.sh")) { UseShellExecute = false });
            var started = Stopwatch.StartNew();
            while (new ServiceNamedPipe().ServiceOperational() == 0)
            {
                if (_service.HasExited || started.Elapsed > TimeSpan.FromSeconds(90))
                    throw new TimeoutException("The agent service did not open its pipe.");
                Thread.Sleep(500);
            }
        }

        public void Dispose()
        {
            if (!_service.HasExited)
                _service.Kill();
            _service.WaitForExit();
        }
    }

    /// <summary>
    /// Does the logon screen's part for one provider as the stand-in (stubs/CredentialProvider
    /// Example) does, with its host classes: usage scenario, user array, tiles, typed fields,
    /// Connect and GetSerialization.
    /// </summary>
    public class LogonScreen
    {
        public readonly HostEvents Events = new HostEvents();
        public readonly ICredentialProvider Provider;

        public LogonScreen(ICredentialProvider provider)
        {
            Provider = provider;
        }

        /// <summary>
        /// Users are given as "SID=DOMAIN\name".
        /// </summary>
        public int Start(_CREDENTIAL_PROVIDER_USAGE_SCENARIO scenario, uint flags = 0, params string[] users)
        {
            var hr = Provider.SetUsageScenario(scenario, flags);
            ((ICredentialProviderSetUserArray)Provider).SetUserArray(new HostUserArray(users.Select(user => user.Split('=')).Select(user => new HostUser(user[0], user[1])).ToList()));
            Provider.Advise(Events, 1);
            return hr;
        }

        /// <summary>
        /// What the logon screen lets show after the filter: 1 for each provider allowed, 0 for
        /// each hidden.
        /// </summary>
        public static int[] Filter(ICredentialProviderFilter filter, _CREDENTIAL_PROVIDER_USAGE_SCENARIO scenario, Guid[] providers)
        {
            var clsids = Marshal.AllocHGlobal(16 * providers.Length);
            var allow = Marshal.AllocHGlobal(4 * providers.Length);
            try
            {
                for (var i = 0; i < providers.Length; i++)
                {
                    Marshal.Copy(providers[i].ToByteArray(), 0, clsids + 16 * i, 16);
                    Marshal.WriteInt32(allow, 4 * i, 1);
                }
                filter.Filter(scenario, 0, clsids, allow, (uint)providers.Length);
                return Enumerable.Range(0, providers.Length).Select(i => Marshal.ReadInt32(allow, 4 * i)).ToArray();
            }
            finally
            {
                Marshal.FreeHGlobal(clsids);
                Marshal.FreeHGlobal(allow);
            }
        }

        public ICredentialProviderCredential Select(uint tile)
        {
            Provider.GetCredentialCount(out _, out _, out _);
            Assert.Equal(HRESULT.S_OK, Provider.GetCredentialAt(tile, out var credential));
            credential.Advise(Events);
            credential.SetSelected(out _);
            return credential;
        }

        public _CREDENTIAL_PROVIDER_FIELD_STATE State(ICredentialProviderCredential tile, uint field)
        {
            tile.GetFieldState(field, out var state, out _);
            return state;
        }

        /// <summary>
        /// Types the values into their fields, connects and asks for the serialization: the
        /// response, status text and the unpacked logon (message type, domain, user, password), or
        /// null where none came back.
        /// </summary>
        public (_CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE Response, string Text, string[] Logon) Submit(ICredentialProviderCredential tile, params (uint Field, string Value)[] values)
        {
            foreach (var value in values)
                tile.SetStringValue(value.Field, value.Value);
            (tile as IConnectableCredentialProviderCredential)?.Connect(new HostQueryContinue());
            tile.GetSerialization(out var response, out var serialization, out var text, out _);
            string[] logon = null;
            if (serialization.cbSerialization > 0)
            {
                var bytes = new byte[serialization.cbSerialization];
                Marshal.Copy(serialization.rgbSerialization, bytes, 0, bytes.Length);
                logon = Program.UnpackUnlockLogon(bytes, IntPtr.Size);
            }
            return (response, text, logon);
        }
    }
}
