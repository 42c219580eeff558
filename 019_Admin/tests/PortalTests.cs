/*
 * Drives the admin portal's page methods over HTTP as a signed-in administrator, then reads users
 * back from the directory with AdminSite.Reload to check what the portal saved. Each test makes a
 * fresh user through the shared AdminSite fixture and calls the portal through a Browser. On
 * supplies the domain and account arguments. Update copies the form's read, merge and save round
 * trip. Error turns a failed call's HttpRequestException into its message text for matching. xUnit
 * builds the class once per test, so each test signs in a new administrator with its own cookies.
 */
using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text.RegularExpressions;
using Fenrirex.Core;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Fenrirex.Web.Admin.Tests
{
    /// <summary>The portal's jobs for an administrator signed in with the directory password.</summary>
    [Collection("Admin")]
    public class PortalTests
    {
        static readonly string Domain = AdminSite.Domain;
        readonly AdminSite _site;
        readonly Browser _admin;

        /// <summary>
        /// Serve restarts the site only when the requested logon technology differs from the one
        /// last served, so password mode stays up across tests. The new account joins the
        /// Administrators role, which is why GetSettings reports "Administrator".
        /// </summary>
        public PortalTests(AdminSite site)
        {
            _site = site;
            _site.Serve(PortalLogonTechnologies.Password);
            _admin = new Browser(site);
            Assert.True(_admin.SignIn(site.NewAccount("admin", Roles.Administrators), AdminSite.Password));
        }

        /// <summary>The user's page method arguments: the domain and account, and any others.</summary>
        static object On(User user, object others = null)
        {
            var arguments = JObject.FromObject(new { domain = Domain, account = user.AccountName });
            // The other arguments' properties are merged into the same JSON object, so each page
            // method receives one flat set of named arguments.
            if (others != null) arguments.Merge(JObject.FromObject(others));
            return arguments;
        }

        /// <summary>Changes the user as the page's form does: reads it, sets the fields, saves it.</summary>
        JToken Update(User user, object fields)
        {
            // GetUser returns the whole form data. Merging only the changed fields onto it before
            // UpdateUser means every field not named keeps the value just read.
            JToken dataUser = _admin.Call("GetUser", On(user));
            ((JObject)dataUser).Merge(JObject.FromObject(fields));
            return _admin.Call("UpdateUser", On(user, new { dataUser }));
        }

        /// <summary>
        /// Call throws with the status code followed by the server's message, so callers can match
        /// the page method's own error wording.
        /// </summary>
        string Error(string method, object arguments) =>
            Assert.Throws<HttpRequestException>(() => _admin.Call(method, arguments)).Message;

        [Fact]
        public void TheSettingsNameTheCallersRoleAndOfferNoLicensedOption()
        {
            // The fixture's licence channel answers as an unlicensed server does, so both licence
            // flags must be false.
            JToken settings = _admin.Call("GetSettings");
            Assert.Equal("Administrator", (string)settings["Role"]);
            Assert.False((bool)settings["HasMfaLicence"]);
            Assert.False((bool)settings["HasPsmLicence"]);
            Assert.Contains("AppleiOS", settings["TokenTypes"].Select(t => (string)t["Item2"]));
            Assert.NotEmpty(settings["TimeZones"]);
        }

        [Fact]
        public void UsersAreFoundInTheDomainsOfTheDirectory()
        {
            User user = _site.NewUser("found");
            Assert.Contains(Domain, _admin.Call("GetDomains").Select(d => (string)d));
            Assert.IsType<JArray>(_admin.Call("GetRealms"));
            // The last name is "Run" plus the run id plus a counter, so it is unique, and the
            // search must match exactly this one account.
            JToken found = Assert.Single(_admin.Call("GetUsers", new { domain = Domain, search = user.LastName }));
            Assert.Equal(user.AccountName, (string)found["AccountName"]);
            Assert.Equal("found", (string)found["FirstName"]);
            // GetUserAccounts returns rows as arrays, and the first item of the single row is the
            // account name.
            Assert.Equal(user.AccountName, (string)Assert.Single(_admin.Call("GetUserAccounts", new { domain = Domain, search = user.LastName }))[0]);
            Assert.Empty(_admin.Call("GetUsers", new { domain = Domain, search = "nobody-" + Guid.NewGuid().ToString("N") }));
        }

        [Fact]
        public void AUsersTechnologiesAndAccountAreReadAndChanged()
        {
            User user = _site.NewUser("changed");
            JToken read = _admin.Call("GetUser", On(user));
            // NewUser provisioned PINphrase and PINpass, so both read back as on.
            Assert.True((bool)read["PinPhraseEnabled"] && (bool)read["PinPassPINOn"]);
            Assert.Equal("6x6", (string)read["PinGridMIPWH"]);

            // Disabled = false is sent explicitly, so the saved user must still be enabled, as
            // checked below.
            Update(user, new { PinPhraseEnabled = false, PinGridEnable2FA = true, PinGridRequire2FA = true, PinPassOTPLength = 8, MobileNumber = "+447700900123", Disabled = false });
            User saved = AdminSite.Reload(user.AccountName);
            Assert.False(saved.PinPhraseEnabled());
            Assert.True(saved.PinGridEnabled() && saved.PinGridRequire2FA && saved.Enabled);
            Assert.Equal(8, saved.PinPassOTPLength);
            Assert.Equal("+447700900123", saved.MobileNumber);
        }

        [Fact]
        public void AnEmergencyOverrideCodeIsSetAndThenAccepted()
        {
            User user = _site.NewUser("override");
            // A five-character code is refused for length, and "Never" is refused as an expiry
            // type. Both are checked before any valid update is saved.
            Assert.Contains("at least 6 characters", Error("UpdateUser", On(user, new { dataUser = new { EmergencyOverrideEnabled = true, EmergencyOverrideCode = "12345" } })));
            Assert.Contains("invalid Emergency Override Expiry Type", Error("UpdateUser",
                On(user, new { dataUser = new { EmergencyOverrideEnabled = true, EmergencyOverrideCode = "Override-2", EmergencyOverrideExpiryMethod = "Never" } })));

            Update(user, new { Disabled = false, EmergencyOverrideEnabled = true, EmergencyOverrideCode = "Override-2", EmergencyOverrideExpiryMethod = "nLogins" });
            User saved = AdminSite.Reload(user.AccountName);
            Assert.Equal(TemporaryAccessCodeExpiryMethods.nLogins, saved.EmergencyOverrideExpiryMethod);
            // Call throws on any failure, so returning normally means the override code was
            // accepted.
            _admin.Call("ValidateUser", On(user, new { OTC = "Override-2" }));
        }

        [Fact]
        public void ATokenIsSentByMailAndItsCodeChecked()
        {
            User user = _site.NewUser("token");
            Update(user, new { Disabled = false });
            _admin.Call("sendToken", On(user));
            // NewUser set a six-digit OTP length, so the mailed code after "Pass:" is six digits.
            // The passcode is the PIN followed by the code, so the PIN followed by "000000" is
            // refused.
            string code = Regex.Match(AdminSite.Mail(user.MailAddress), @"Pass:\s*(\d{6})").Groups[1].Value;
            Assert.Contains("Invalid One Time Code", Error("ValidateUser", On(user, new { OTC = AdminSite.Pin + "000000" })));
            _admin.Call("ValidateUser", On(user, new { OTC = AdminSite.Pin + code }));
        }

        /// <summary>A pre-send batch the portal mails is kept on the user, so its code is accepted.</summary>
        [Fact]
        public void APreSentBatchIsKeptAndItsMailedCodeAccepted()
        {
            User user = _site.NewUser("presend");
            user.PinPassQueueType = QueueOptions.PreSend;   // as the console's PINpass wizard sets it
            user.Save();
            _admin.Call("sendToken", On(user));
            // In pre-send queueing the code arrives with spaces between digits. The pattern
            // therefore takes digits and spaces, and the spaces are removed before use.
            string code = Regex.Match(AdminSite.Mail(user.MailAddress), @"Pass:\s*([\d ]+)").Groups[1].Value.Replace(" ", "");   // mailed as "5 5 5 5 3 7"
            _admin.Call("ValidateUser", On(user, new { OTC = AdminSite.Pin + code }));
        }

        [Fact]
        public void APinPhraseChallengeIsShownAndEachTechnologysSecretSet()
        {
            User user = _site.NewUser("secrets");
            Assert.StartsWith("Please provide the", (string)_admin.Call("GetPinPhraseToken", On(user)));

            // The positions are sent zero-based, but the expected hash below is built from each
            // position plus one (0→1, 6→7, 12→13, 18→19, 24→25, 20→21), salted with the user's
            // salt and using the settings' hash level.
            _admin.Call("PINgridUpdateMIP", On(user, new { mip = "0,6,12,18,24,20" }));
            _admin.Call("PINphraseResetCodeword", On(user, new { codeword = "lighthouse" }));
            _admin.Call("PINpassUpdatePIN", On(user, new { pin = "9753" }));
            User saved = AdminSite.Reload(user.AccountName);
            int hashLevel = Singleton.Instance().GetGlobalSettingsNoCache().PinGridHASHLevel;
            Assert.Equal(PinGrid.Engine.GetMIPHash("1,7,13,19,25,21", saved.UserSalt, hashLevel, new Logfile()), saved.PinGridMIP);
            Assert.Equal("9753", saved.PinPassPIN);
            // The user object still holds the answers loaded at creation, so inequality shows that
            // the codeword reset replaced them.
            Assert.NotEqual(user.PinPhraseAnswers, saved.PinPhraseAnswers);
        }

        [Fact]
        public void DevicesAreAddedDisabledAndDeleted()
        {
            User user = _site.NewUser("devices");
            _admin.Call("AddTokenDevice", On(user, new { tokenID = "phone1", enabled = true, tokenType = "Android" }));
            JToken device = Assert.Single(_admin.Call("GetUser", On(user))["Devices"]);
            // The device list reports the friendly type name rather than the "Android" key that
            // was sent.
            Assert.Equal("Google Android", (string)device["tokenNiceType"]);
            Assert.True((bool)device["isEnabled"]);

            _admin.Call("EnableTokenDevice", On(user, new { enabled = false, tokenID = "phone1" }));
            Assert.False((bool)_admin.Call("GetUser", On(user))["Devices"][0]["isEnabled"]);
            _admin.Call("DeleteTokenDevice", On(user, new { tokenID = "phone1" }));
            Assert.Empty(AdminSite.Reload(user.AccountName).Devices);
        }

        [Theory]
        [InlineData("WindowsDesktop", DeviceTypes.WindowsDesktop)]
        [InlineData("AppleiOS", DeviceTypes.AppleiOS)]
        public void APinGridVerificationRowIsGivenOnlyForTheCurrentMinutesParity(string tokenType, DeviceTypes deviceType)
        {
            User user = _site.NewUser("grid");
            _admin.Call("AddTokenDevice", On(user, new { tokenID = "desk1", enabled = true, tokenType }));
            JToken row = null;
            // Only one row is available in each minute, and the minute can turn between reading
            // the server time and asking for a row. Any failure on the first attempt is swallowed
            // and the time is read again. A failure on the second attempt is raised.
            for (int attempt = 0; row == null && attempt < 2; attempt++)   // once more if the minute turned in between
            {
                long serverTime = (long)_admin.Call("GetServerTime");
                int line = 2 - (int)(DateTimeOffset.FromUnixTimeMilliseconds(serverTime).LocalDateTime.Minute % 2);
                try
                {
                    // The line after the available one must be refused with the not-available
                    // message, before the available line is asked for.
                    Assert.Contains("not available for the current minute", Error("GenerateMatrixLine", On(user, new { device = "desk1", line = line + 1, clientServerTimeDiff = 0 })));
                    row = _admin.Call("GenerateMatrixLine", On(user, new { device = "desk1", line, clientServerTimeDiff = 0 }));
                }
                catch (Exception) when (attempt == 0) { }
            }
            // The expected value is generated locally from the row's first item, six digits, a
            // zero offset, the device type and the device id. It must equal the row's two items
            // joined by a comma.
            string expected = PinGrid.Engine.GenerateVerificationCode((int)row["Item1"], 6, 0, deviceType, "desk1", "", new Logfile());
            Assert.Equal(expected, (string)row["Item1"] + "," + (string)row["Item2"]);
            Assert.Matches("^[0-9]{6}$", (string)row["Item2"]);
        }

        [Fact]
        public void AUsersWindowsPasswordIsResetAndThePolicyCheckWaitsForItsLicence()
        {
            User user = _site.NewUser("password");
            Assert.IsType<JObject>(_admin.Call("GetPasswordPolicy"));
            JToken check = _admin.Call("CheckPasswordPolicy", On(user, new { password = "short", forceAllChecks = true }));
            // Even for "short", every value of the check comes back null.
            Assert.All(check.Values(), value => Assert.Equal(JTokenType.Null, value.Type));

            _admin.Call("WindowsPasswordChange", On(user, new { password = "Reset-Pass-7" }));
            // The new password is checked directly against the directory, not through the portal.
            Assert.Equal(AbstractEngine.ValidateCredentialResults.Success, AdminSite.Reload(user.AccountName).ValidateADPassword("Reset-Pass-7"));
        }

        [Fact]
        public void GetTokenDrawsTheGridAndWritesThePhraseChallenge()
        {
            User user = _site.NewUser("images");
            HttpResponseMessage grid = _admin.Get("GetToken.ashx?type=pingrid&accountName=" + user.AccountName);
            Assert.Equal("image/png", grid.Content.Headers.ContentType.MediaType);
            byte[] png = grid.Content.ReadAsByteArrayAsync().Result;
            // A PNG file begins with the byte 0x89 followed by "PNG".
            Assert.Equal(new byte[] { 0x89, (byte)'P', (byte)'N', (byte)'G' }, png.Take(4));
            Assert.Equal("text/plain", _admin.Get("GetToken.ashx?type=PinPhrase&accountName=" + user.AccountName).Content.Headers.ContentType.MediaType);
            // A token type the handler does not draw answers with status 500.
            Assert.Equal(HttpStatusCode.InternalServerError, _admin.Get("GetToken.ashx?type=picture&accountName=" + user.AccountName).StatusCode);
        }

        [Fact]
        public void AnUnknownUserCannotBeOpenedOrSentAToken()
        {
            // The random suffix makes the account name one that the directory does not hold.
            var nobody = new { domain = Domain, account = "nobody-" + Guid.NewGuid().ToString("N").Substring(0, 8) };
            Assert.Contains("User was Not loaded", Error("GetUser", nobody));
            Assert.Contains("does not exist", Error("sendToken", nobody));
        }
    }
}
