/*
 * Drives the provider through the LogonScreen helper the way the logon screen does: start a usage
 * scenario with the listed users, select a tile by index, set its fields, then read the
 * serialisation response, the status text and the logon fields. The agent is reached, but its
 * server never answers, so the provider grants no usage. Licensed gets past that by setting the
 * usage flags on the provider after Start. Each test changes policy only inside its using blocks
 * with TestMachine.Policy. The shared Agent collection keeps these tests from running alongside
 * the other agent tests.
 */
using System;
using System.Runtime.InteropServices;
using Fenrirex.WDA.CredentialProvider.Interop;
using Xunit;
using static Fenrirex.WDA.CredentialProvider.Interop._CREDENTIAL_PROVIDER_USAGE_SCENARIO;
using static Fenrirex.WDA.CredentialProvider.Interop._CREDENTIAL_PROVIDER_FIELD_STATE;

namespace Fenrirex.WDA.CredentialProvider.Tests
{
    /// <summary>
    /// The MFA provider driven as the logon screen drives it, against the running agent service,
    /// whose server does not answer. The agent offers no usage while the server grants no licence,
    /// so the tile tests begin behind that check: they give the provider the usage flags a licensed
    /// agent answers.
    /// </summary>
    [Collection("Agent")]
    public class ProviderTests : IClassFixture<RunningAgent>
    {
        /// <summary>
        /// A user in the form Start takes, a SID, then '=' and the account name. It is internal so
        /// StoppedAgentTests can start the provider with the same user.
        /// </summary>
        internal const string Alice = @"S-1-5-21-1004336348-1177238915-682003330-1104=FENRIREX\alice";
        /// <summary>
        /// A local account whose domain part is ".", which the serialised logon at the
        /// local-account test keeps as it is.
        /// </summary>
        private const string LocalBob = @"S-1-5-21-1004336348-1177238915-682003330-1001=.\bob";
        // MfaLogonView's fields.
        private const uint PinGrid = 1, AccountExpiry = 2, TypedUsername = 5, Password = 6, OneTimeCode = 7;
        // PushLogonView's, PasswordChangeView's and PasswordLogonView's.
        private const uint PushPassword = 4, PushCode = 5;
        /// <summary>
        /// Field ids are per view, so the same number names different fields on different tiles: 5
        /// is TypedUsername, PushCode or OldPassword depending on the tile.
        /// </summary>
        private const uint OldPassword = 5, NewPassword = 6, ConfirmPassword = 7;
        /// <summary>
        /// The password logon view's ids, used by the forgotten-password test, where tile 1 takes a
        /// typed username.
        /// </summary>
        private const uint Username = 3, ForgotPassword = 6;

        /// <summary>
        /// Returns a screen whose provider acts as if the agent answered the given flags. Start
        /// runs first, without a licence, and the flags are written through reflection afterwards,
        /// so the tiles each test selects follow them.
        /// </summary>
        private static LogonScreen Licensed(UsageFlags flags, _CREDENTIAL_PROVIDER_USAGE_SCENARIO scenario, params string[] users)
        {
            var provider = new FenrirexProvider();
            var screen = new LogonScreen(provider);
            // Every tile test depends on this: an unlicensed Start must still answer E_NOTIMPL
            // before the flags are forced.
            Assert.Equal(HRESULT.E_NOTIMPL, screen.Start(scenario, 0, users));
            typeof(FenrirexProvider).GetProperty(nameof(FenrirexProvider.UsageFlags)).SetValue(provider, flags);
            return screen;
        }

        [Fact]
        public void NoTilesWithoutALicenceOrWherePolicyOrCredUiFlagsTurnTheProviderOff()
        {
            var provider = new FenrirexProvider();
            // The agent is reached but grants no licence, so the provider declines even though
            // ServiceOperational stays true. StoppedAgentTests covers the opposite case, where the
            // agent itself is gone.
            Assert.Equal(HRESULT.E_NOTIMPL, new LogonScreen(provider).Start(CPUS_LOGON, 0, Alice));
            Assert.True(provider.ServiceOperational);

            // For CredUI, these two flags together make the provider decline before any licence
            // matters.
            Assert.Equal(HRESULT.E_NOTIMPL, new FenrirexProvider().SetUsageScenario(CPUS_CREDUI, (uint)(CredentialFlag.CREDUIWIN_AUTHPACKAGE_ONLY | CredentialFlag.CREDUIWIN_ENUMERATE_CURRENT_USER)));
            using (TestMachine.Policy("DisableMFA", 1))
            using (TestMachine.Policy("DisablePSM", 1))
            {
                provider = new FenrirexProvider();
                Assert.Equal(HRESULT.E_NOTIMPL, provider.SetUsageScenario(CPUS_LOGON, 0));
                // With both the MFA and PSM policies off, the provider stops counting the service
                // as operational.
                Assert.False(provider.ServiceOperational);
            }
        }

        /// <summary>
        /// Tile types by case: MFA alone at logon gives the MFA tile; with Push at unlock, the push
        /// tile; with Oidc, the browser tile; PSM alone gives the password tile; the
        /// change-password scenario gives the change tile.
        /// </summary>
        [Theory]
        [InlineData(UsageFlags.Mfa, CPUS_LOGON, typeof(MfaLogonCredential))]
        [InlineData(UsageFlags.Mfa | UsageFlags.Push, CPUS_UNLOCK_WORKSTATION, typeof(PushCredential))]
        [InlineData(UsageFlags.Mfa | UsageFlags.Oidc, CPUS_LOGON, typeof(OidcCredential))]
        [InlineData(UsageFlags.Psm, CPUS_LOGON, typeof(PasswordCredential))]
        [InlineData(UsageFlags.Mfa, CPUS_CHANGE_PASSWORD, typeof(PasswordChangeCredential))]
        public void TheTilesFollowTheUsageAndTheScenario(UsageFlags flags, _CREDENTIAL_PROVIDER_USAGE_SCENARIO scenario, Type tile)
        {
            var screen = Licensed(flags, scenario, Alice);

            // Tile 0 is the first listed user's tile.
            Assert.IsType(tile, screen.Select(0));
        }

        [Fact]
        public void ALocalAccountTheAgentAcceptsIsSerialisedWithItsPassword()
        {
            var screen = Licensed(UsageFlags.Mfa, CPUS_LOGON, LocalBob);

            // Submit sets each (field, value) pair on the tile, then asks it for its
            // serialisation.
            var result = screen.Submit(screen.Select(0), (Password, "Winter2024!"), (OneTimeCode, "123456"));

            Assert.Equal(_CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_RETURN_CREDENTIAL_FINISHED, result.Response);
            // The logon carries the domain ".", the account name and the password as typed. The
            // one-time code does not appear in it.
            Assert.Equal(new[] { "2", ".", "bob", "Winter2024!" }, result.Logon);
        }

        [Fact]
        public void ADomainLogonIsRefusedWhileTheServerCannotCheckTheCodeAndWithoutACode()
        {
            var screen = Licensed(UsageFlags.Mfa, CPUS_LOGON, Alice);

            var result = screen.Submit(screen.Select(0), (Password, "Winter2024!"), (OneTimeCode, "123456"));
            // A domain account needs the server to check the code. With the server silent, the
            // tile does not finish and returns no logon.
            Assert.Equal(_CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_NOT_FINISHED, result.Response);
            Assert.Equal("Service not available. Please contact your administrator.", result.Text);
            Assert.Null(result.Logon);

            // Leaving out the one-time code gives the prompt for it instead of the service
            // message.
            result = screen.Submit(screen.Select(0), (Password, "Winter2024!"));
            Assert.Equal("Please enter your one time code.", result.Text);

            // The same on the tile for another user, whose name is typed.
            result = screen.Submit(screen.Select(1), (TypedUsername, @"FENRIREX\alice"), (Password, "Winter2024!"));
            // Tile 1 is the tile for another user. It asks for the code in the same way.
            Assert.Equal("Please enter your one time code.", result.Text);
            Assert.Null(result.Logon);
        }

        [Fact]
        public void APinGridTileShowsAChallengeGrid()
        {
            // This policy adds the challenge grid bitmap to the MFA tile.
            using (TestMachine.Policy("DevicelessOtpAuthProvider", 1))
            {
                var screen = Licensed(UsageFlags.Mfa, CPUS_LOGON, Alice);
                // The count is asked for before GetCredentialAt, in the order the logon screen
                // uses, and the tile is taken without being selected.
                screen.Provider.GetCredentialCount(out _, out _, out _);
                screen.Provider.GetCredentialAt(0, out var tile);

                // A non-zero handle means a grid image was produced.
                tile.GetBitmapValue(PinGrid, out var grid);
                Assert.NotEqual(IntPtr.Zero, grid);
                Assert.Equal(CPFS_DISPLAY_IN_SELECTED_TILE, screen.State(tile, PinGrid));
            }
        }

        [Fact]
        public void AnExpiryLabelTellsWhenTheAccountExpires()
        {
            // This policy shows the account-expiry label on the selected tile.
            using (TestMachine.Policy("EnableShowAccountExpiry", 1))
            {
                var screen = Licensed(UsageFlags.Mfa, CPUS_LOGON, Alice);
                var tile = screen.Select(0);

                Assert.Equal(CPFS_DISPLAY_IN_SELECTED_TILE, screen.State(tile, AccountExpiry));
                tile.GetStringValue(AccountExpiry, out var label);
                // The label text this test expects for this account while the server does not
                // answer.
                Assert.Equal("Your account has expired. Please contact your administrator.", label);
            }
        }

        [Fact]
        public void APushTileWaitsForThePushAndAsksForACodeWhereNoPushCanBeSent()
        {
            var screen = Licensed(UsageFlags.Mfa | UsageFlags.Push, CPUS_LOGON, Alice);

            var tile = screen.Select(0);
            // The listed user's push tile shows the password field and keeps the code field hidden
            // while a push can be awaited.
            Assert.Equal(CPFS_DISPLAY_IN_SELECTED_TILE, screen.State(tile, PushPassword));
            Assert.Equal(CPFS_HIDDEN, screen.State(tile, PushCode));
            // Tile 1 has no known user to push to, so it asks for a code.
            Assert.Equal(CPFS_DISPLAY_IN_SELECTED_TILE, screen.State(screen.Select(1), PushCode));

            ((FenrirexProvider)screen.Provider).Mode = ProviderMode.PushCancelled;
            // Mode lives on the concrete provider. Once it is set to PushCancelled, reselecting
            // tile 0 shows the code field.
            Assert.Equal(CPFS_DISPLAY_IN_SELECTED_TILE, screen.State(screen.Select(0), PushCode));
        }

        [Fact]
        public void APasswordChangeIsRefusedWhenTheNewPasswordsDifferOrTheServerCannotMakeIt()
        {
            var screen = Licensed(UsageFlags.Psm, CPUS_CHANGE_PASSWORD, Alice);

            var result = screen.Submit(screen.Select(0), (OldPassword, "Winter2024!"), (NewPassword, "Spring2025!"), (ConfirmPassword, "Spring2025?"));
            Assert.Equal(_CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_NOT_FINISHED, result.Response);
            // The mismatch is checked before any server call, and the text lists it as a "- "
            // item.
            Assert.Contains("- Passwords don't match", result.Text);

            result = screen.Submit(screen.Select(0), (OldPassword, "Winter2024!"), (NewPassword, "Spring2025!"), (ConfirmPassword, "Spring2025!"));
            // With matching passwords the request reaches the server, which cannot make the
            // change.
            Assert.StartsWith("Failed to update password...", result.Text);
        }

        [Fact]
        public void APasswordChangeCancelledWhileItIsCheckedIsNotReportedAsMade()
        {
            var screen = Licensed(UsageFlags.Mfa, CPUS_CHANGE_PASSWORD, Alice);
            var tile = screen.Select(0);
            tile.SetStringValue(OldPassword, "Winter2024!");
            tile.SetStringValue(NewPassword, "Spring2025!");
            tile.SetStringValue(ConfirmPassword, "Spring2025!");

            ((IConnectableCredentialProviderCredential)tile).Connect(new Cancelled());
            tile.GetSerialization(out var response, out _, out var text, out _);

            // The cancelled change reports a failure, not a finished credential.
            Assert.Equal(_CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_NOT_FINISHED, response);
            Assert.StartsWith("Failed to update password...", text);
        }

        /// <summary>
        /// The user cancels on the status screen.
        /// </summary>
        private sealed class Cancelled : IQueryContinueWithStatus
        {
            /// <summary>
            /// S_FALSE from QueryContinue tells the caller to stop.
            /// </summary>
            public int QueryContinue() => HRESULT.S_FALSE;
            public int SetStatusMessage(string psz) => HRESULT.S_OK;
        }

        [Fact]
        public void AForgottenPasswordsResetCodeIsNotSentWhileTheServerDoesNotAnswer()
        {
            // This policy puts the forgotten-password link on the password logon tile.
            using (TestMachine.Policy("EnablePasswordResetSms", 1))
            {
                var screen = Licensed(UsageFlags.Psm, CPUS_LOGON, Alice);
                var tile = screen.Select(1);
                Assert.Equal(CPFS_DISPLAY_IN_SELECTED_TILE, screen.State(tile, ForgotPassword));

                // Clicking the link switches the tile to asking for a username, and Submit then
                // asks for the reset code to be sent.
                tile.CommandLinkClicked(ForgotPassword);
                var result = screen.Submit(tile, (Username, @"FENRIREX\alice"));

                Assert.Equal("Failed to send code...", result.Text);
            }
        }

        [Fact]
        public void TheFilterHidesTheProvidersPolicyNamesUnlessMfaIsOff()
        {
            // The filter is given three providers: the default password provider, the smart-card
            // provider and a random custom one.
            var custom = Guid.NewGuid();
            var providers = new[] { new Guid(Common.CLSID_CDefaultProviderWin8), new Guid(Common.CLSID_CSmartCardProviderWin8), custom };
            using (TestMachine.Policy("DisableWindowsUsernamePasswordLogons", 1))
            using (TestMachine.Policy("DisableCustomLogons", $"not-a-guid,{custom}"))
            {
                // 1 keeps a provider and 0 hides it. The password provider is hidden by the first
                // policy and the custom one by the list. The "not-a-guid" entry is passed over
                // without affecting the GUID after it.
                Assert.Equal(new[] { 0, 1, 0 }, LogonScreen.Filter(new FenrirexProvider(), CPUS_LOGON, providers));
                using (TestMachine.Policy("DisableMFA", 1))
                    Assert.Equal(new[] { 1, 1, 1 }, LogonScreen.Filter(new FenrirexProvider(), CPUS_LOGON, providers));
            }
        }
    }

    /// <summary>
    /// Without the agent service the provider offers no tiles.
    /// </summary>
    [Collection("Agent")]
    public class StoppedAgentTests
    {
        /// <summary>
        /// This class takes no RunningAgent fixture. The shared collection keeps it from running at
        /// the same time as tests that have one.
        /// </summary>
        [Fact]
        public void WithTheAgentStoppedTheProviderTakesNoPart()
        {
            // A short access timeout keeps the provider's wait for the absent service brief.
            using (TestMachine.Policy("FenrirexWDAServiceAccessTimeout", 1))
            {
                var provider = new FenrirexProvider();

                Assert.Equal(HRESULT.E_NOTIMPL, new LogonScreen(provider).Start(CPUS_LOGON, 0, ProviderTests.Alice));
                // With no service reached, the provider reports it as not operational.
                Assert.False(provider.ServiceOperational);
            }
        }
    }
}
