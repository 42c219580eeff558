/*
 * Tests the Common helpers and extensions that the agent, its providers and its dialogs share. The
 * fixture sets Mono's registry path first, so the registry calls go to a folder beside the test
 * binaries.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Security;
using Xunit;

namespace Fenrirex.WDA.Tests
{
    /// <summary>
    /// Points Mono's machine registry at a folder of this test project before any test reads it.
    /// </summary>
    public class TestRegistry
    {
        /// <summary>
        /// Set in the fixture's constructor so the path is in place before any test opens a
        /// registry key.
        /// </summary>
        public TestRegistry() =>
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "registry"));
    }

    /// <summary>The helpers the agent, its providers and its dialogs share.</summary>
    public class HelperTests : IClassFixture<TestRegistry>
    {
        [Fact]
        public void APipeOpensOnlyForAProviderRegisteredInTheRegistry()
        {
            const string providers = @"SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers\";
            // Deletes the FIDO provider's key, without failing if it is missing, and creates the
            // provider's key, so the result does not depend on earlier runs.
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(providers + Common.FidoCredentialProviderRegistryKeyName, false);
            Microsoft.Win32.Registry.LocalMachine.CreateSubKey(providers + Common.FenrirexCredentialProviderRegistryKeyName).Close();

            Assert.True(Common.IsCredentialProviderRegistered(Common.FenrirexCredentialProviderRegistryKeyName));
            Assert.False(Common.IsCredentialProviderRegistered(Common.FidoCredentialProviderRegistryKeyName));
        }

        [Fact]
        public void PasswordCheckResultsGetTheAgentsNames()
        {
            // Keys are renamed to the agent's names and the unknown key is dropped. Several result
            // names gain a "Disable" prefix.
            var results = Common.ConvertCheckResults(new Dictionary<string, string>
            {
                ["MinLength"] = "False", ["MaxSequentialKeyboardChars"] = "True", ["SharedPasswordProtection"] = "True",
                ["OfflineBreachDatabase"] = "False", ["OnlineBreachDatabase"] = "True", ["Unknown"] = "False"
            });

            Assert.Equal(new Dictionary<string, string>
            {
                ["MinLength"] = "False", ["MaxSequentialKeyBoardChars"] = "True", ["DisableSharedPasswordProtection"] = "True",
                ["DisableOnlineBreachDatabase"] = "false", ["DisableOfflineBreachDatabase"] = "False"
            }, results);
            Assert.Equal("True", Common.ConvertCheckResults(new Dictionary<string, string> { ["OfflineBreachDatabase"] = "True", ["OnlineBreachDatabase"] = "True" })["DisableOnlineBreachDatabase"]);
        }

        [Fact]
        public void WebAuthnNamesComeFromTheServerAddress()
        {
            // The relying party is the host alone. The origin keeps the scheme and any non-default
            // port.
            var authority = new Uri("https://auth.example.com:8444/Idp/connect?x=1");

            Assert.Equal("auth.example.com", Common.RelyingPartyFromUri(authority));
            Assert.Equal("https://auth.example.com:8444", Common.OriginFromUri(authority));
            // Port 443 is the https default, so the origin leaves it out.
            Assert.Equal("https://auth.example.com", Common.OriginFromUri(new Uri("https://auth.example.com:443/Idp/")));
            // Base64 is turned into its URL-safe form: '+' becomes '-', '/' becomes '_', and the
            // '=' padding is dropped.
            Assert.Equal("ab-_cd", Common.EncodeBase64Certificate("ab+/cd=="));
        }

        [Fact]
        public void SecureStringsAreReadAsBytesAndTheCopyIsCleared()
        {
            var pin = new SecureString();
            foreach (var c in "0427") pin.AppendChar(c);
            byte[] seen = null;

            // Process hands the PIN's characters to the callback as bytes and returns the
            // callback's result.
            Assert.Equal("0427", pin.Process(bytes => { seen = bytes; return System.Text.Encoding.ASCII.GetString(bytes); }));
            // After Process returns, the very array the callback saw is all zeros, so the plain
            // copy does not outlive the call.
            Assert.Equal(new byte[4], seen);
            Assert.True(pin.IsNumeric());
            pin.AppendChar('x');
            Assert.False(pin.IsNumeric());
        }

        [Fact]
        public void BioEnrolmentSupportIsReadFromTheKeysBioEnrollOption()
        {
            // Bio enrolment counts as supported whenever the key reports a bioEnroll option,
            // whatever its value. Without the option it is not supported.
            Assert.False(new Models.DeviceOptionsMessage { Options = new Dictionary<string, bool> { ["clientPin"] = true } }.SupportsBioEnroll());
            Assert.True(new Models.DeviceOptionsMessage { Options = new Dictionary<string, bool> { ["bioEnroll"] = false } }.SupportsBioEnroll());
        }
    }
}
