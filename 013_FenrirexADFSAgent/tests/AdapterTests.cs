/*
 * Drives the AD FS adapter as AD FS would, through the AdfsHost stub, while the Fenrirex web
 * service cannot be reached. AgentRegistry runs once for the class and points the registry at a
 * folder of the test output. Each test then calls Load, which rewrites the policy key, clears the
 * cached policy and server manager in Common, and builds a new host. SilentServer's port is
 * written as the server port, so every call the adapter makes to the server connects and gets no
 * answer. Its connection count tells a test whether the adapter tried the server. xUnit makes a
 * new class instance for each test, so each test gets its own SilentServer, stopped in Dispose.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Fenrirex.Stubs.AdfsAuthentication.Example;
using Microsoft.IdentityServer.Web.Authentication.External;
using Xunit;

namespace Fenrirex.ADFS.Agent.Tests
{
    /// <summary>
    /// Points Mono's machine registry at a folder of this test project, with the agent's log folder
    /// set as the installer sets it, before the adapter reads it.
    /// </summary>
    public class AgentRegistry
    {
        /// <summary>
        /// Runs once, as the class fixture, before any test loads the adapter. The environment
        /// variable has to be set before Registry.LocalMachine is first used, or Mono reads its
        /// default store. CreateSubKey opens the key, or makes it when missing, and LoggingFolder
        /// points at a logs folder beside the test binaries.
        /// </summary>
        public AgentRegistry()
        {
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "registry"));
            using (var settings = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Fenrirex\ADFS Agent"))
                settings.SetValue("LoggingFolder", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs"));
        }
    }

    /// <summary>
    /// A server that takes connections and answers none, counting them: the server is unreachable
    /// for the adapter, and a test sees whether the adapter tried it.
    /// </summary>
    public sealed class SilentServer : IDisposable
    {
        /// <summary>
        /// Port 0 lets the system pick a free loopback port, which Port reads back once the
        /// listener has started.
        /// </summary>
        private readonly TcpListener _listener = new TcpListener(IPAddress.Loopback, 0);
        /// <summary>
        /// Written by the accept thread with Interlocked and read by the test with Volatile.Read.
        /// </summary>
        private int _connections;

        public SilentServer()
        {
            _listener.Start();
            new Thread(() =>
            {
                try
                {
                    // Each connection is counted and closed at once, so the adapter gets its
                    // connection but never an answer. Once Dispose stops the listener,
                    // AcceptTcpClient throws and the background thread ends quietly.
                    while (true)
                    {
                        var client = _listener.AcceptTcpClient();
                        Interlocked.Increment(ref _connections);
                        client.Close();
                    }
                }
                catch (SocketException) { }
                catch (ObjectDisposedException) { }
            }) { IsBackground = true }.Start();
        }

        /// <summary>
        /// Valid only after Start, which the constructor has already called.
        /// </summary>
        public int Port => ((IPEndPoint)_listener.LocalEndpoint).Port;
        public int Connections => Volatile.Read(ref _connections);

        public void Dispose() => _listener.Stop();
    }

    /// <summary>The adapter as AD FS drives it (stubs/AdfsAuthentication/Example), with the web service out of reach.</summary>
    public class AdapterTests : IClassFixture<AgentRegistry>, IDisposable
    {
        /// <summary>
        /// Load deletes and rewrites this whole key, so no value left by an earlier test carries
        /// over.
        /// </summary>
        private const string PolicyKey = @"SOFTWARE\Policies\Fenrirex\ADFS Agent";
        /// <summary>
        /// The OTP authentication method the adapter's metadata offers, and the one claim it issues
        /// on success.
        /// </summary>
        private const string Otp = "http://schemas.microsoft.com/ws/2012/12/authmethod/otp";
        /// <summary>
        /// The opening words of the form's error text, which the pages are searched for.
        /// </summary>
        private const string ErrorText = "The passcode could not be verified.";

        private readonly SilentServer _server = new SilentServer();

        /// <summary>Sets the group policy, then loads the adapter afresh as AD FS does at start.</summary>
        private AdfsHost Load(params object[] policy)
        {
            // The false argument makes this a no-op when the key does not exist.
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(PolicyKey, false);
            using (var key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(PolicyKey))
            {
                // Defaults for every test. A policy pair with the same name is written after them,
                // so it overrides them.
                key.SetValue("FenrirexServerNames", "localhost");
                key.SetValue("FenrirexServerPort", _server.Port.ToString());
                // The policy arrives as name and value pairs, for example ("RequireMFA", 1), and
                // an odd count throws. An int value is stored as a DWORD, while the port above is
                // stored as a string.
                for (var i = 0; i < policy.Length; i += 2)
                    key.SetValue((string)policy[i], policy[i + 1]);
            }
            // Clearing both forces the new host to read the policy afresh and build a new server
            // manager; the first test expects both filled again once Load returns.
            Common.Policy = null;
            Common.AuthenticationServerManager = null;
            return new AdfsHost(new MyAdapter(), new MemoryStream());
        }

        public void Dispose() => _server.Dispose();

        [Fact]
        public void LoadReadsThePolicyAndPointsTheServerManagerAtItsServers()
        {
            // The server names carry blanks, an empty entry, a duplicate and an invalid name, and
            // only one localhost is expected back. The asserts also expect a timeout of 30 to come
            // out as 20 seconds and a refresh time of 2000 to come out as 1440 minutes.
            using (Load("FenrirexServerNames", " localhost, ,localhost,bad name!", "FenrirexServerAccessTimeout", 30, "FenrirexServerRefreshTime", 2000, "RequireMFA", 1))
            {
                Assert.Equal(new[] { "localhost" }, Common.Policy.FenrirexServerNames);
                Assert.True(Common.Policy.RequireMFA);
                Assert.Equal(TimeSpan.FromMinutes(1440), Common.Policy.FenrirexServerRefreshTime);
                var manager = Common.AuthenticationServerManager;
                Assert.Equal(new[] { "localhost" }, manager.GetTargetFenrirexServerNames());
                Assert.Equal(_server.Port, manager.AsmPolicy.FenrirexServerPort);
                Assert.Equal(TimeSpan.FromSeconds(20), manager.AsmPolicy.FenrirexServerAccessTimeout);
                // The web service address is built from the scheme, the host, the policy's port
                // and the /Services/ path.
                Assert.Equal($"https://localhost:{_server.Port}/Services/", manager.GetServiceAddress(Core.AuthenticationServerType.WebService, "localhost"));
            }
        }

        [Fact]
        public void MetadataOffersTheOtpMethodForTheUpnClaimInEachLanguageItNames()
        {
            // Needs no Load, because the metadata reads no policy.
            var metadata = new MyMetadata();

            Assert.Contains(Otp, metadata.AuthenticationMethods);
            Assert.Equal(new[] { "http://schemas.xmlsoap.org/ws/2005/05/identity/claims/upn" }, metadata.IdentityClaims);
            // Every language that has a friendly name must also be among the available LCIDs.
            Assert.All(metadata.FriendlyNames.Keys, lcid => Assert.Contains(lcid, metadata.AvailableLcids));
        }

        [Fact]
        public void UserTheServerCannotFlagIsStillAskedForThePasscodeOnTheForm()
        {
            using (var host = Load())
            {
                // The adapter stays available even though the server gave no answer. The
                // connection count shows that it tried, and the user is then recorded in the
                // context as not flagged for MFA.
                Assert.True(host.IsAvailableForUser("alice@fenrirex.test"));
                Assert.True(_server.Connections > 0);
                Assert.Equal(false, host.Context.Data["IsMfaUser"]);
                Assert.Equal("alice@fenrirex.test", host.Context.Data["AccountName"]);

                // State 0 of the form: the account name and the answer field, with no error text.
                var page = host.BeginAuthentication();

                Assert.Contains("alice@fenrirex.test", page);
                Assert.Contains("name=\"ChallengeQuestionAnswer\"", page);
                Assert.DoesNotContain(ErrorText, page);
            }
        }

        [Fact]
        public void UserNotFlaggedForMfaPassesWithTheOtpClaimWhenRequireMfaIsOff()
        {
            using (var host = Load("RequireMFA", 0))
            {
                host.IsAvailableForUser("bob@fenrirex.test");
                host.BeginAuthentication();
                // Taken after BeginAuthentication, so that only what TryEndAuthentication does
                // gets counted.
                var connections = _server.Connections;

                // An empty passcode is enough here, because with RequireMFA off an unflagged user
                // gets the OTP claim without a server check.
                host.TryEndAuthentication("");

                Assert.Equal(new[] { Otp }, host.Claims.Select(c => c.Value));
                Assert.Equal(connections, _server.Connections);
            }
        }

        [Fact]
        public void WithRequireMfaAPasscodeIsCheckedWithTheServerAndAnEmptyOneIsNot()
        {
            using (var host = Load("RequireMFA", 1))
            {
                host.IsAvailableForUser("carol@fenrirex.test");
                host.BeginAuthentication();
                var connections = _server.Connections;

                // With RequireMFA on, an empty passcode is turned away before any connection is
                // made, and the form is shown again with the error text.
                var page = host.TryEndAuthentication("");
                Assert.Empty(host.Claims);
                Assert.Contains(ErrorText, page);
                Assert.Equal(connections, _server.Connections);

                // A non-empty passcode is sent to the server. The server never answers, so the
                // connection count rises while the user gets no claim and the error page is shown
                // again.
                page = host.TryEndAuthentication("123456");
                Assert.Empty(host.Claims);
                Assert.Contains(ErrorText, page);
                Assert.Contains("carol@fenrirex.test", page);
                Assert.True(_server.Connections > connections);
            }
        }

        [Fact]
        public void AnswerMissingFromThePostEndsInTheErrorPage()
        {
            using (var host = Load("RequireMFA", 1))
            {
                host.IsAvailableForUser("dave@fenrirex.test");
                // A second adapter is used on its own, reading the context that the host's
                // IsAvailableForUser has already filled.
                var adapter = new MyAdapter();

                // ProofData without a ChallengeQuestionAnswer makes TryEndAuthentication throw
                // rather than return a page.
                var ex = Assert.Throws<ExternalAuthenticationException>(() => adapter.TryEndAuthentication(host.Context, new ProofData(), null, out _));
                // OnError's result, taken as a presentation form, renders the error page for the
                // account kept in the context.
                var page = ((IAdapterPresentationForm)adapter.OnError(null, ex)).GetFormHtml(host.Context.Lcid);

                Assert.Contains(ErrorText, page);
                Assert.Contains("dave@fenrirex.test", page);
            }
        }
    }
}
