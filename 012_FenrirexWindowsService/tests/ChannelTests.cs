/*
 * Runs the service in-process through RunningService, calls the CMS events, authentication and
 * licence channels that Singleton hands out, and checks the Application log for the events the
 * service writes. After disposal, its pipe must no longer answer. The second test sends a RADIUS
 * logon for a new directory user and expects a reject plus the licence event.
 */
using System;
using Fenrirex.Core;
using ServiceWire.NamedPipes;
using Xunit;

namespace Fenrirex.WindowsService.Tests
{
    /// <summary>The channels Core's clients call, answered over ServiceWire by the running service.</summary>
    [Collection("Machine")]
    public class ChannelTests
    {
        [Fact]
        public void ServesCoreClientsUntilStopped()
        {
            // One second back, so an event from the same second still passes the TimeGenerated
            // check in Events.
            DateTime since = DateTime.Now.AddSeconds(-1);
            using (new RunningService())
            {
                using (var client = Singleton.Instance().GetWindowsServiceCmsEventsChannel())
                {
                    client.Proxy.TokenHardwareAdded("jo", "device-012", DeviceTypes.WindowsDesktop, true);
                }
                // Event 1960 must name both the device and the user passed to TokenHardwareAdded.
                Assert.Contains(MachineRegistry.Events(1960, since), message => message.Contains("device-012") && message.Contains("jo"));
                using (var client = Singleton.Instance().GetWindowsServiceAuthenticationChannel())
                {
                    Assert.True(client.Proxy.TestConnection());
                }
                using (var client = Singleton.Instance().GetWindowsServiceLicenceChannel())
                {
                    // No licence is installed, and the licensing stand-in grants none.
                    Assert.False(client.Proxy.IsLicenceValid(LicenceProducts.Mfa));
                    Assert.Null(client.Proxy.GetUsageCount(LicenceProducts.Mfa));
                }
            }

            // Dispose called OnStop, so a new client on the authentication pipe, with a 1000 ms
            // connect timeout, must fail.
            Assert.ThrowsAny<Exception>(() =>
            {
                using (var client = new NpClient<IWindowsServiceAuthenticationChannel>(new NpEndPoint(RunningService.Pipes + "AuthenticationChannel", 1000)))
                {
                    client.Proxy.TestConnection();
                }
            });
        }

        [Fact]
        public void RadiusLogonIsRefusedWhileTheMfaLicenceIsMissing()
        {
            DateTime since = DateTime.Now.AddSeconds(-1);
            using (TestDirectory directory = new TestDirectory())
            using (User user = directory.AddUser("radius"))
            using (new RunningService())
            using (var client = Singleton.Instance().GetWindowsServiceAuthenticationChannel())
            {
                // The account is sent with the FENRIREX\ prefix. With no valid MFA licence, the
                // test expects AccessReject and event 3762.
                RadiusReturnData reply = client.Proxy.AuthenticateRadius(@"FENRIREX\" + user.AccountName, "123456", "127.0.0.1", "0.0.0.0");

                Assert.Equal(RadiusRfcCodes.AccessReject, reply.RadiusReturnCode);
                Assert.Contains(MachineRegistry.Events(3762, since), message => message.Contains(user.AccountName) && message.Contains("licence is invalid"));
            }
        }
    }
}
