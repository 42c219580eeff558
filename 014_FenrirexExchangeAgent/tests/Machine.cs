using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using Microsoft.Win32;
using Xunit;

namespace Fenrirex.ExchangeAgent.Tests
{
    [CollectionDefinition("Machine")]
    public class MachineCollection : ICollectionFixture<MachineRegistry> { }

    /// <summary>
    /// Points Mono's machine registry (this process's and the site's) at a folder of this test
    /// project, and names the authentication server there: this machine, on a port nothing listens
    /// on, since the server's web API (020) isn't served here.
    /// </summary>
    public class MachineRegistry
    {
        public const string PolicyPath = @"SOFTWARE\Policies\Fenrirex\Exchange Agent";

        public MachineRegistry()
        {
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "registry"));
            SetValues(@"SOFTWARE\Fenrirex\Authentication Server",
                "FenrirexServerNames", "localhost", "FenrirexServerPort", ClosedPort().ToString(), "FenrirexServerDisableSsl", 1);
        }

        public static void SetValues(string path, params object[] pairs)
        {
            using (var key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(path))
            {
                for (int i = 0; i < pairs.Length; i += 2)
                    key.SetValue((string)pairs[i], pairs[i + 1]);
                key.Flush(); // Mono writes the file some seconds later otherwise, too late for the site
            }
        }

        /// <summary>The Exchange Agent policy: DisableDeviceless, RequireMFA, EnableAdPasswordless, AuthenticationTechnology.</summary>
        public static void SetPolicy(int disableDeviceless, int requireMfa, int enableAdPasswordless, int authenticationTechnology) =>
            SetValues(PolicyPath, "DisableDeviceless", disableDeviceless, "RequireMFA", requireMfa,
                "EnableAdPasswordless", enableAdPasswordless, "AuthenticationTechnology", authenticationTechnology);

        /// <summary>A loopback port nothing listens on.</summary>
        public static int ClosedPort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }
    }
}
