/*
 * Checks how PasswordSecurityPolicy and DynamicPasswordExpiry read the password policy key in
 * Mono's machine registry. Each test writes values into the key, loads, and checks both the values
 * it set and the defaults of those it did not; Dispose deletes the key so the next test starts
 * without it.
 */
using System;
using Xunit;

namespace Fenrirex.PasswordSecurity.Tests
{
    /// <summary>
    /// Every test class is in this collection, so the tests run one at a time, and its fixture
    /// points Mono's machine registry at a folder of this test project before any test reads it,
    /// so that other test runs on the machine do not see or change these tests' settings.
    /// </summary>
    [CollectionDefinition("Machine")]
    public class MachineCollection : ICollectionFixture<MachineRegistry> { }

    public class MachineRegistry
    {
        public MachineRegistry()
        {
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "registry"));
        }
    }

    /// <summary>The password policy and expiry zones read from the policy key.</summary>
    [Collection("Machine")]
    public class PolicyTests : IDisposable
    {
        private const string PolicyPath = @"SOFTWARE\Policies\Fenrirex\Password Policy";
        /// <summary>
        /// xUnit builds a new instance for each test, so this is read before each test, ahead of
        /// the constructor body.
        /// </summary>
        private readonly bool _keyExisted = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(PolicyPath) != null;

        public PolicyTests()
        {
            // Refuses to run over an existing key, since the tests would write into it and Dispose
            // would then delete it.
            Assert.False(_keyExisted, "the password policy key is already set on this machine");
        }

        public void Dispose()
        {
            // false: no exception when a test wrote nothing and the key is absent.
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(PolicyPath, false);
        }

        private static void SetPolicy(string name, object value)
        {
            using (var key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(PolicyPath))
                key.SetValue(name, value);
        }

        [Fact]
        public void PolicyLoadsItsSettingsAndDefaults()
        {
            SetPolicy("EnablePasswordPolicy", 1);
            SetPolicy("MinLength", 10);
            SetPolicy("DisallowSpaces", 1);
            SetPolicy("PasswordExpiryMaximumAgeDefault", 90);

            var policy = new PasswordSecurityPolicy(new Logfile());
            policy.Load();

            Assert.True(policy.Loaded);
            Assert.True(policy.EnablePasswordPolicy);
            Assert.Equal(10, policy.MinLength);
            // MaxLength was not set; 127 is the value the policy loads in its place.
            Assert.Equal(127, policy.MaxLength);
            Assert.True(policy.DisallowSpaces);
            Assert.False(policy.AllowUsername);
            // Setting the default maximum age alone turns default expiry on.
            Assert.True(policy.DynamicPasswordExpiry.DefaultExpiryEnabled);
            Assert.Equal(90, policy.DynamicPasswordExpiry.PasswordExpiryMaximumAgeDefault);
        }

        [Fact]
        public void WithoutThePolicyKeyNothingIsLoaded()
        {
            var policy = new PasswordSecurityPolicy(new Logfile());
            policy.Load();

            Assert.False(policy.Loaded);
            Assert.Equal(0, policy.MinLength);
            // Without the key the expiry settings are not loaded at all, not merely left empty.
            Assert.Null(policy.DynamicPasswordExpiry);
        }

        [Fact]
        public void ExpiryZonesAreOnlyThoseSet()
        {
            SetPolicy("PasswordExpiryLengthZone3", 15);
            SetPolicy("PasswordExpiryMaximumAgeZone3", 365);
            SetPolicy("PasswordExpiryNeverExpiresLength", 25);

            var expiry = new DynamicPasswordExpiry(new Logfile());
            expiry.Load();

            Assert.True(expiry.Loaded);
            Assert.True(expiry.DynamicExpiryEnabled);
            // Only zone values are set, so dynamic expiry is on and default expiry off.
            Assert.False(expiry.DefaultExpiryEnabled);
            // Five zones, zero-based: zone 3 is index 2, and unset zones are null rather than 0.
            Assert.Equal(new int?[] { null, null, 15, null, null }, expiry.PasswordExpiryLengthZone);
            Assert.Equal(365, expiry.PasswordExpiryMaximumAgeZone[2]);
            Assert.Equal(25, expiry.PasswordExpiryNeverExpiresLength);
            Assert.Equal("Zone 3", DynamicPasswordExpiry.ZoneToString(DynamicPasswordExpiry.Zones.Zone3));
        }
    }
}
