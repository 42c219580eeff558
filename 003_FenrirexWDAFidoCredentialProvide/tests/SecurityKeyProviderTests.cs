using System;
using System.Collections.Generic;
using Fenrirex.WDA.CredentialProvider.Interop;
using Fenrirex.WDA.CredentialProvider.Tests;
using Fenrirex.WDA.FidoCredentialProvider.Views;
using Fenrirex.WDA.Models;
using Xunit;
using static Fenrirex.WDA.CredentialProvider.Interop._CREDENTIAL_PROVIDER_USAGE_SCENARIO;

namespace Fenrirex.WDA.FidoCredentialProvider.Tests
{
    /// <summary>
    /// The security-key provider driven as the logon screen drives it, against the running agent
    /// service, whose server does not answer and which has no key attached.
    /// </summary>
    [Collection("Agent")]
    public class SecurityKeyProviderTests : IClassFixture<RunningAgent>
    {
        private const string AliceSid = "S-1-5-21-1004336348-1177238915-682003330-1104", Alice = AliceSid + @"=FENRIREX\alice";
        private const string BobSid = "S-1-5-21-1004336348-1177238915-682003330-1001";
        // SecurityKeyLogonView's access code field.
        private const uint AccessCode = 3;
        // PasswordCaptureView's password, old, new and confirm password fields.
        private const uint Password = 1, OldPassword = 2, NewPassword = 3, ConfirmPassword = 4;

        [Fact]
        public void NoTilesWithoutALicenceNorForCredUi()
        {
            Assert.Equal(HRESULT.E_NOTIMPL, new LogonScreen(new SecurityKeyProvider()).Start(CPUS_LOGON, 0, Alice));
            Assert.Equal(HRESULT.E_NOTIMPL, new SecurityKeyProvider().SetUsageScenario(CPUS_CREDUI, 0));
        }

        [Fact]
        public void TheFilterHidesTheProvidersPolicyNamesOnLogonOnly()
        {
            var providers = new[] { new Guid(CredentialProvider.CLSID_CSmartCardProviderWin8), new Guid(CredentialProvider.CLSID_MyIdMultiFactorProvider), new Guid(CredentialProvider.CLSID_CDefaultProviderWin8) };
            using (TestMachine.Policy("DisableWindowsSmartCardLogons", 1))
            using (TestMachine.Policy("DisableMyIdMultiFactorLogons", 1))
            {
                Assert.Equal(new[] { 0, 0, 1 }, LogonScreen.Filter(new SecurityKeyProvider(), CPUS_LOGON, providers));
                Assert.Equal(new[] { 1, 1, 1 }, LogonScreen.Filter(new SecurityKeyProvider(), CPUS_CREDUI, providers));
            }
        }

        [Fact]
        public void ARemoteCredentialIsStampedWithThisProvider()
        {
            var remote = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION { ulAuthenticationPackage = 2, clsidCredentialProvider = Guid.NewGuid(), cbSerialization = 7 };

            new SecurityKeyProvider().UpdateRemoteCredential(ref remote, out var local);

            Assert.Equal(new Guid("00005c42-0000-0000-a080-00005a0a0000"), local.clsidCredentialProvider);
            Assert.Equal(7u, local.cbSerialization);
        }

        /// <summary>
        /// With no user who has a key there is no tile; the tile for a user with a registered key
        /// is then made as the provider makes it (the agent names a user from the SID only for
        /// well-known accounts here), for a user with no key at hand.
        /// </summary>
        [Fact]
        public void ATemporaryAccessCodeIsAskedForWithoutAKeyAndRefusedWhenTheServerDoesNotAcceptIt()
        {
            using (TestMachine.Policy("EnableTemporaryAccessCode", 1))
            {
                var provider = new SecurityKeyProvider();
                var screen = new LogonScreen(provider);
                screen.Start(CPUS_LOGON);
                Assert.Equal(HRESULT.S_OK, provider.GetCredentialCount(out var count, out _, out _));
                Assert.Equal(0u, count);
                var view = new SecurityKeyLogonView(provider, new List<string> { AliceSid }, new List<string> { @"FENRIREX\alice" }, !provider.Policy.EnableTemporaryAccessCode);
                view.AddFields();
                var tile = view.CreateCredential(0);
                tile.Advise(screen.Events);

                Assert.Equal(_CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, screen.State(tile, AccessCode));
                Assert.Equal("The temporary access code is not valid.", screen.Submit(tile, (AccessCode, "")).Text);
                Assert.Equal("The temporary access code is not valid.", screen.Submit(tile, (AccessCode, "73914620")).Text);
            }
        }

        /// <summary>
        /// After a key sign-in whose stored password was refused, the password is captured for the
        /// user of that key, not for the first user on the screen.
        /// </summary>
        [Fact]
        public void ThePasswordIsCapturedForTheUserWhoseKeyWasUsed()
        {
            var provider = new SecurityKeyProvider();
            var screen = new LogonScreen(provider);
            screen.Start(CPUS_LOGON);
            var view = new PasswordCaptureView(provider, new List<string> { AliceSid, BobSid }, new List<string> { @"FENRIREX\alice", @".\bob" }, BobSid, false);
            view.AddFields();
            var tile = view.CreateCredential(0);
            tile.Advise(screen.Events);

            Assert.Equal(new[] { "2", ".", "bob", "Spring2025!" }, screen.Submit(tile, (Password, "Spring2025!")).Logon);
        }

        /// <summary>
        /// A password change the agent could not make (its server does not answer) is shown as not
        /// made, and the new password is not sent to sign in with.
        /// </summary>
        [Fact]
        public void AFailedPasswordChangeIsShownAndNotSignedInWith()
        {
            var provider = new SecurityKeyProvider();
            var screen = new LogonScreen(provider);
            screen.Start(CPUS_LOGON);
            var view = new PasswordCaptureView(provider, new List<string> { AliceSid }, new List<string> { @"FENRIREX\alice" }, AliceSid, true);
            view.AddFields();
            var tile = view.CreateCredential(0);
            tile.Advise(screen.Events);

            var result = screen.Submit(tile, (OldPassword, "Winter2024!"), (NewPassword, "Spring2025!"), (ConfirmPassword, "Spring2025!"));
            Assert.Equal("The password was not updated." + Environment.NewLine, result.Text);
            Assert.Null(result.Logon);
        }

        /// <summary>
        /// A key with a PIN whose credential the agent could not make (the key is not at hand) is
        /// shown as not registered.
        /// </summary>
        [Fact]
        public void AKeyTheAgentCouldNotRegisterIsShownAsNotRegistered()
        {
            var provider = new SecurityKeyProvider();
            var screen = new LogonScreen(provider);
            screen.Start(CPUS_LOGON);
            var view = new SecurityKeyRegisterView(provider, new List<string> { "S-1-5-18" }, new List<string> { @"NT AUTHORITY\SYSTEM" }, false);
            view.AddFields();
            var options = new DeviceOptionsMessage("no-key") { Options = new Dictionary<string, bool> { ["clientPin"] = true } };
            var tile = new RegisterSecurityKeyCredential(view, "S-1-5-18", @"NT AUTHORITY\SYSTEM", new DeviceInfo { Path = "no-key" }, options, "pin", false);
            tile.Advise(screen.Events);

            Assert.Equal("The security key was not registered.", screen.Submit(tile, ((uint)view.GetFieldIndex("txtPin"), "123456")).Text);
        }
    }

    /// <summary>
    /// Without the agent service the scenario fails (through COM, a failed call), and the logon
    /// screen shows no tile of this provider.
    /// </summary>
    [Collection("Agent")]
    public class StoppedAgentTests
    {
        [Fact]
        public void WithTheAgentStoppedTheScenarioFails()
        {
            var failure = Assert.ThrowsAny<Exception>(() => new SecurityKeyProvider().SetUsageScenario(CPUS_LOGON, 0));
            Assert.IsType<TimeoutException>(failure.GetBaseException());
        }
    }
}
