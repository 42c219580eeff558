/*
 * Works out when a user's password expires and which expiry zone decided it, using policy values
 * read from a policy key under HKEY_LOCAL_MACHINE. Load copies the positive DWORD values into the
 * zone arrays and single settings and turns on the enabled flags. GetPasswordExpiryInfo calls Load
 * while Loaded is false. It then picks, in order, the AD never-expires flag, a length that never
 * expires, the highest-numbered matching length zone, the default maximum age or a 42-day
 * fallback. The result pairs an expiry date with the Zones value that produced it, ZoneToString
 * turns that value into a label, and every step is written to the Logfile passed to the
 * constructor.
 */
using Fenrirex.Core;
using System;

namespace Fenrirex.PasswordSecurity
{
    /// <summary>
    /// One instance holds the policy state, and GetPasswordExpiryInfo can load it lazily, so the
    /// same instance keeps its loaded values for later calls.
    /// </summary>
    public class DynamicPasswordExpiry
    {
        /// <summary>
        /// Zone1 to Zone5 have the values 1 to 5, so a zone array index i converts with (Zones)(i +
        /// 1); Default, NeverExpires, Ad and Unknown label the other outcomes GetPasswordExpiryInfo
        /// can return.
        /// </summary>
        public enum Zones
        {
            Default = 0,
            Zone1 = 1,
            Zone2 = 2,
            Zone3 = 3,
            Zone4 = 4,
            Zone5 = 5,
            NeverExpires = 6,
            Ad = 7,
            Unknown = 8,
        }

        /// <summary>
        /// Minimum password length for each zone, index 0 for Zone1 through index 4 for Zone5; an
        /// entry stays null unless Load read a positive value for it.
        /// </summary>
        public int?[] PasswordExpiryLengthZone { get; set; }

        /// <summary>
        /// Maximum password age in days for each zone, indexed like PasswordExpiryLengthZone; a
        /// zone whose length matches but whose entry here is null falls through to the default
        /// calculation.
        /// </summary>
        public int?[] PasswordExpiryMaximumAgeZone { get; set; }

        /// <summary>
        /// Maximum age in days used when no zone matches; while null, the 42-day fallback applies
        /// instead and the zone reported is Ad.
        /// </summary>
        public int? PasswordExpiryMaximumAgeDefault { get; set; }

        /// <summary>
        /// A password at least this long gets DateTime.MaxValue and Zones.NeverExpires, ahead of
        /// any zone.
        /// </summary>
        public int? PasswordExpiryNeverExpiresLength { get; set; }

        /// <summary>
        /// Turned on by Load only when PasswordExpiryMaximumAgeDefault is positive.
        /// </summary>
        public bool DefaultExpiryEnabled { get; set; }

        /// <summary>
        /// Turned on by Load when any zone length, any zone maximum age or the never-expires length
        /// is positive.
        /// </summary>
        public bool DynamicExpiryEnabled { get; set; }

        /// <summary>
        /// True only after Load found the registry key; while false, GetPasswordExpiryInfo calls
        /// Load again on each call that reaches the policy step.
        /// </summary>
        public bool Loaded { get; set; }

        private Logfile _log;

        public DynamicPasswordExpiry(Logfile log)
        {
            // The log is required because Load and GetPasswordExpiryInfo write to it on every
            // path.
            if (log == null) throw new ArgumentNullException("log");
            _log = log;
            // Both arrays hold exactly five zones; the scan in GetPasswordExpiryInfo indexes 4
            // down to 0 and relies on this length.
            PasswordExpiryLengthZone = new int?[5];
            PasswordExpiryMaximumAgeZone = new int?[5];
        }

        /// <summary>
        /// Reads each setting as a DWORD with 0 passed as the default, keeps only values above 0
        /// and logs each as set or Not Set. Nothing is cleared first, so a second call can add or
        /// overwrite values but never remove earlier ones, and the enabled flags are only ever
        /// turned on.
        /// </summary>
        public void Load()
        {
            _log.AddHeader1("DynamicPasswordExpiry Load");

            var registryRoot = new Registry("HKEY_LOCAL_MACHINE\\SOFTWARE\\Policies\\Fenrirex\\Password Policy");

            // If the key is missing nothing is read and Loaded stays false, leaving every value
            // null.
            if (registryRoot.KeyPathExists)
            {
                // A value of 0 or less is treated as not set and leaves the property null.
                int passwordExpiryMaximumAgeDefault = (int)registryRoot.GetValue("PasswordExpiryMaximumAgeDefault", Microsoft.Win32.RegistryValueKind.DWord, 0);
                if (passwordExpiryMaximumAgeDefault > 0)
                {
                    PasswordExpiryMaximumAgeDefault = passwordExpiryMaximumAgeDefault;
                    DefaultExpiryEnabled = true;
                    _log.AddText(string.Format("Policy                 PasswordExpiryMaximumAgeDefault: {0}", PasswordExpiryMaximumAgeDefault), true);
                }
                else
                {
                    _log.AddText(string.Format("Policy                 PasswordExpiryMaximumAgeDefault: Not Set."), true);
                }

                // Zone lengths 1 to 5 go to indexes 0 to 4.
                int passwordExpiryLengthZone1 = (int)registryRoot.GetValue("PasswordExpiryLengthZone1", Microsoft.Win32.RegistryValueKind.DWord, 0);
                if (passwordExpiryLengthZone1 > 0)
                {
                    PasswordExpiryLengthZone[0] = passwordExpiryLengthZone1;
                    DynamicExpiryEnabled = true;
                    _log.AddText(string.Format("Policy                 PasswordExpiryLengthZone1: {0}", PasswordExpiryLengthZone[0]), true);
                }
                else
                {
                    _log.AddText(string.Format("Policy                 PasswordExpiryLengthZone1: Not Set."), true);
                }

                int passwordExpiryLengthZone2 = (int)registryRoot.GetValue("PasswordExpiryLengthZone2", Microsoft.Win32.RegistryValueKind.DWord, 0);
                if (passwordExpiryLengthZone2 > 0)
                {
                    PasswordExpiryLengthZone[1] = passwordExpiryLengthZone2;
                    DynamicExpiryEnabled = true;
                    _log.AddText(string.Format("Policy                 PasswordExpiryLengthZone2: {0}", PasswordExpiryLengthZone[1]), true);
                }
                else
                {
                    _log.AddText(string.Format("Policy                 PasswordExpiryLengthZone2: Not Set."), true);
                }

                int passwordExpiryLengthZone3 = (int)registryRoot.GetValue("PasswordExpiryLengthZone3", Microsoft.Win32.RegistryValueKind.DWord, 0);
                if (passwordExpiryLengthZone3 > 0)
                {
                    PasswordExpiryLengthZone[2] = passwordExpiryLengthZone3;
                    DynamicExpiryEnabled = true;
                    _log.AddText(string.Format("Policy                 PasswordExpiryLengthZone3: {0}", PasswordExpiryLengthZone[2]), true);
                }
                else
                {
                    _log.AddText(string.Format("Policy                 PasswordExpiryLengthZone3: Not Set."), true);
                }

                int passwordExpiryLengthZone4 = (int)registryRoot.GetValue("PasswordExpiryLengthZone4", Microsoft.Win32.RegistryValueKind.DWord, 0);
                if (passwordExpiryLengthZone4 > 0)
                {
                    PasswordExpiryLengthZone[3] = passwordExpiryLengthZone4;
                    DynamicExpiryEnabled = true;
                    _log.AddText(string.Format("Policy                 PasswordExpiryLengthZone4: {0}", PasswordExpiryLengthZone[3]), true);
                }
                else
                {
                    _log.AddText(string.Format("Policy                 PasswordExpiryLengthZone4: Not Set."), true);
                }

                int passwordExpiryLengthZone5 = (int)registryRoot.GetValue("PasswordExpiryLengthZone5", Microsoft.Win32.RegistryValueKind.DWord, 0);
                if (passwordExpiryLengthZone5 > 0)
                {
                    PasswordExpiryLengthZone[4] = passwordExpiryLengthZone5;
                    DynamicExpiryEnabled = true;
                    _log.AddText(string.Format("Policy                 PasswordExpiryLengthZone5: {0}", PasswordExpiryLengthZone[4]), true);
                }
                else
                {
                    _log.AddText(string.Format("Policy                 PasswordExpiryLengthZone5: Not Set."), true);
                }

                // Zone maximum ages use the same index mapping as the zone lengths.
                int passwordExpiryMaximumAgeZone1 = (int)registryRoot.GetValue("PasswordExpiryMaximumAgeZone1", Microsoft.Win32.RegistryValueKind.DWord, 0);
                if (passwordExpiryMaximumAgeZone1 > 0)
                {
                    PasswordExpiryMaximumAgeZone[0] = passwordExpiryMaximumAgeZone1;
                    DynamicExpiryEnabled = true;
                    _log.AddText(string.Format("Policy                 PasswordExpiryMaximumAgeZone1: {0}", PasswordExpiryMaximumAgeZone[0]), true);
                }
                else
                {
                    _log.AddText(string.Format("Policy                 PasswordExpiryMaximumAgeZone1: Not Set."), true);
                }

                int passwordExpiryMaximumAgeZone2 = (int)registryRoot.GetValue("PasswordExpiryMaximumAgeZone2", Microsoft.Win32.RegistryValueKind.DWord, 0);
                if (passwordExpiryMaximumAgeZone2 > 0)
                {
                    PasswordExpiryMaximumAgeZone[1] = passwordExpiryMaximumAgeZone2;
                    DynamicExpiryEnabled = true;
                    _log.AddText(string.Format("Policy                 PasswordExpiryMaximumAgeZone2: {0}", PasswordExpiryMaximumAgeZone[1]), true);
                }
                else
                {
                    _log.AddText(string.Format("Policy                 PasswordExpiryMaximumAgeZone2: Not Set."), true);
                }

                int passwordExpiryMaximumAgeZone3 = (int)registryRoot.GetValue("PasswordExpiryMaximumAgeZone3", Microsoft.Win32.RegistryValueKind.DWord, 0);
                if (passwordExpiryMaximumAgeZone3 > 0)
                {
                    PasswordExpiryMaximumAgeZone[2] = passwordExpiryMaximumAgeZone3;
                    DynamicExpiryEnabled = true;
                    _log.AddText(string.Format("Policy                 PasswordExpiryMaximumAgeZone3: {0}", PasswordExpiryMaximumAgeZone[2]), true);
                }
                else
                {
                    _log.AddText(string.Format("Policy                 PasswordExpiryMaximumAgeZone3: Not Set."), true);
                }

                int passwordExpiryMaximumAgeZone4 = (int)registryRoot.GetValue("PasswordExpiryMaximumAgeZone4", Microsoft.Win32.RegistryValueKind.DWord, 0);
                if (passwordExpiryMaximumAgeZone4 > 0)
                {
                    PasswordExpiryMaximumAgeZone[3] = passwordExpiryMaximumAgeZone4;
                    DynamicExpiryEnabled = true;
                    _log.AddText(string.Format("Policy                 PasswordExpiryMaximumAgeZone4: {0}", PasswordExpiryMaximumAgeZone[3]), true);
                }
                else
                {
                    _log.AddText(string.Format("Policy                 PasswordExpiryMaximumAgeZone4: Not Set."), true);
                }

                int passwordExpiryMaximumAgeZone5 = (int)registryRoot.GetValue("PasswordExpiryMaximumAgeZone5", Microsoft.Win32.RegistryValueKind.DWord, 0);
                if (passwordExpiryMaximumAgeZone5 > 0)
                {
                    PasswordExpiryMaximumAgeZone[4] = passwordExpiryMaximumAgeZone5;
                    DynamicExpiryEnabled = true;
                    _log.AddText(string.Format("Policy                 PasswordExpiryMaximumAgeZone5: {0}", PasswordExpiryMaximumAgeZone[4]), true);
                }
                else
                {
                    _log.AddText(string.Format("Policy                 PasswordExpiryMaximumAgeZone5: Not Set."), true);
                }

                int passwordExpiryNeverExpiresLength = (int)registryRoot.GetValue("PasswordExpiryNeverExpiresLength", Microsoft.Win32.RegistryValueKind.DWord, 0);
                if (passwordExpiryNeverExpiresLength > 0)
                {
                    PasswordExpiryNeverExpiresLength = passwordExpiryNeverExpiresLength;
                    DynamicExpiryEnabled = true;
                    _log.AddText(string.Format("Policy                 PasswordExpiryNeverExpiresLength: {0}", PasswordExpiryNeverExpiresLength), true);
                }
                else
                {
                    _log.AddText(string.Format("Policy                 PasswordExpiryNeverExpiresLength: Not Set."), true);
                }

                // Loaded is set even when every value was Not Set, so an empty key still counts as
                // loaded and later calls skip Load.
                Loaded = true;
            }

            _log.AddText(string.Format("DynamicPasswordExpiry Load Complete."), true);
            _log.AddLineBlank();
        }

        /// <summary>
        /// NeverExpires, Ad and Zone1 to Zone5 get their own labels; Default, Unknown and any value
        /// outside the enum all fall to "Default Zone".
        /// </summary>
        public static string ZoneToString(Zones zone)
        {
            switch (zone)
            {
                case Zones.NeverExpires:
                    return "Never Expires Zone";
                case Zones.Ad:
                    return "AD Setting";
                case Zones.Zone1:
                    return "Zone 1";
                case Zones.Zone2:
                    return "Zone 2";
                case Zones.Zone3:
                    return "Zone 3";
                case Zones.Zone4:
                    return "Zone 4";
                case Zones.Zone5:
                    return "Zone 5";
                default:
                    return "Default Zone";
            }

        }

        /// <summary>
        /// Returns the expiry date and the deciding zone. The AD never-expires flag gives MaxValue
        /// with Ad, and an AD last-set date of MinValue gives MinValue with Ad. Only after those
        /// checks is the policy loaded and applied; if it still is not loaded, the answer is
        /// MinValue with Unknown.
        /// </summary>
        public System.Tuple<DateTime, Zones> GetPasswordExpiryInfo(User user)
        {
            _log.AddHeader1("GetPasswordExpiryInfo");
            Tuple<DateTime, Zones> expires;
            GlobalSettings gs = Singleton.Instance().GetGlobalSettings();

            _log.AddText( $"PasswordNeverExpiresAD: {user.PasswordNeverExpiresAD}", true);
            _log.AddText( $"PasswordLastSetAD: {user.PasswordLastSetAD}", true);

            if (user.PasswordNeverExpiresAD)
            {
                expires = Tuple.Create(DateTime.MaxValue, Zones.Ad);
            }
            else
            {
                if (user.PasswordLastSetAD == DateTime.MinValue)
                {
                    expires = Tuple.Create(DateTime.MinValue, Zones.Ad);
                }
                else
                {
                    // A missing key leaves Loaded false, so the registry is read again on every
                    // call that gets here.
                    if (!Loaded)
                        Load();

                    _log.AddText( $"dynamicPasswordExpiry Loaded: {Loaded}", true);

                    if (Loaded)
                    {
                        _log.AddText( $"dynamicPasswordExpiry DefaultExpiryEnabled: {DefaultExpiryEnabled}", true);
                        _log.AddText( $"dynamicPasswordExpiry DynamicExpiryEnabled: {DynamicExpiryEnabled}", true);

                        // With neither flag set no policy value was positive, so the length and
                        // zone logic is skipped.
                        if (DefaultExpiryEnabled || DynamicExpiryEnabled)
                        {
                            // The never-expires length beats every zone; for example, with it set
                            // to 20, a 25-character password returns MaxValue whatever the zones
                            // say.
                            if (PasswordExpiryNeverExpiresLength.HasValue && (user.PasswordLengthAD >= PasswordExpiryNeverExpiresLength.Value))
                            {
                                _log.AddText("Returning MaxValue and NeverExpires", true);
                                expires = Tuple.Create(DateTime.MaxValue, Zones.NeverExpires);
                            }
                            else
                            {
                                DateTime result = DateTime.MinValue;
                                Zones zone = Zones.Default;
                                int daysToExpire = 0;
                                bool zoneFound = false;

                                DateTime currentDate;

                                // All day counts and the final date are measured from this one
                                // reading of the clock, so they agree within the call.
                                currentDate = DateTime.Now;

                                _log.AddText( $"PasswordLengthAD: {user.PasswordLengthAD}", true);
                                
                                // A length of 0 or less skips the zone scan and goes straight to
                                // the default path.
                                if (user.PasswordLengthAD > 0)
                                {
                                    // Scans from Zone5 down to Zone1 and stops at the first
                                    // configured zone whose minimum length the password meets, so
                                    // the highest-numbered qualifying zone wins, not the one with
                                    // the largest threshold. For example, with Zone1 at 8, Zone2
                                    // at 12 and the rest unset, a 14-character password logs
                                    // Zone5, Zone4 and Zone3 as not configured and matches Zone2.
                                    for (int i = 4; i >= 0; i--)
                                    {
                                        if (PasswordExpiryLengthZone[i].HasValue && (PasswordExpiryLengthZone[i].Value > 0))
                                        {
                                            if (user.PasswordLengthAD >= PasswordExpiryLengthZone[i])
                                            {

                                                // The break below runs whether or not this zone has
                                                // a maximum age; without one, lower zones are not
                                                // tried and zoneFound stays false, so the default
                                                // calculation is used.
                                                if (PasswordExpiryMaximumAgeZone[i].HasValue)
                                                {
                                                    zone = (Zones)(i + 1);
                                                    _log.AddText( $"Matched to: {zone}", true);
                                                    // TotalDays is floored, and the +1
                                                    // counts a part day as a whole day. For example,
                                                    // last set 30 days and 2 hours ago with a maximum
                                                    // age of 90 gives 59 days 22 hours, which floors to 59
                                                    // and daysToExpire is 60. A password 3.5 days
                                                    // overdue gives -4 + 1 = -3.
                                                    daysToExpire = (int)Math.Floor(((user.PasswordLastSetAD.AddDays(PasswordExpiryMaximumAgeZone[i].Value)) - currentDate).TotalDays) + 1;
                                                    _log.AddText( $"Days to expire: {daysToExpire}", true);
                                                    zoneFound = true;
                                                }
                                                else
                                                {
                                                    _log.AddText( string.Format("The password length matches {0}, however a value for PasswordExpiryMaximumAge could not be found for the zone.", (Zones)(i + 1)), true);
                                                }
                                                break;
                                            }
                                            else
                                            {
                                                _log.AddText( string.Format("The password length is less than what is required for {0}.", (Zones)(i + 1)), true);
                                            }
                                        }
                                        else
                                        {
                                            _log.AddText( $"Zone{(Zones)(i + 1)} has not been configured.", true);
                                        }
                                    }
                                }

                                // The default path covers three cases: no zone matched, the length
                                // was 0 or less, or the matching zone had no maximum age.
                                if (!zoneFound)
                                {
                                    _log.AddText( "Matched to Default Zone", true);
                                    if (PasswordExpiryMaximumAgeDefault.HasValue)
                                    {
                                        zone = Zones.Default;
                                        _log.AddText( $"Using Default Zone Maximum Age value: {PasswordExpiryMaximumAgeDefault.Value}", true);
                                        daysToExpire = (int)Math.Floor(((user.PasswordLastSetAD.AddDays(PasswordExpiryMaximumAgeDefault.Value)) - currentDate).TotalDays) + 1;
                                    }
                                    else
                                    {
                                        // With no default maximum age, 42 days is used with the
                                        // same floor-plus-one rounding, and the zone reported is
                                        // Ad.
                                        zone = Zones.Ad;
                                        _log.AddText( $"PasswordExpiryMaximumAgeDefault value not set. Using Windows Default value: {42}", true);
                                        daysToExpire = (int)Math.Floor(((user.PasswordLastSetAD.AddDays(42)) - currentDate).TotalDays) + 1;
                                    }
                                }

                                _log.AddText( $"The password will expire in {daysToExpire} days.", true);

                                // Adding the rounded day count to now keeps the current time of
                                // day; 60 gives a moment 60 days ahead, and a negative count gives
                                // a past date.
                                result = currentDate.AddDays(daysToExpire);

                                _log.AddText( "Calculated password expiry date " + Common.GetStringFromDate(result, false) + ".", true);

                                expires = Tuple.Create(result, zone);

                            }
                        }
                        else
                        {
                            // Neither expiry mode is enabled, so the result is taken from the
                            // user's AD flags, with MinValue and Zones.Unknown as the last
                            // fallback.
                            _log.AddText( "Nothing to do. DefaultExpiryEnabled = False and DynamicExpiryEnabled = False", true);

                            if (user.PasswordNeverExpiresAD)
                            {
                                _log.AddText( "Return the maximum date value as it will never expire", true);
                                expires = Tuple.Create(DateTime.MaxValue, Zones.Ad);
                            }
                            else
                            {
                                if (user.PasswordLastSetAD == DateTime.MinValue)
                                {
                                    _log.AddText( "Return the minimum date value as it has already expired", true);
                                    expires = Tuple.Create(DateTime.MinValue, Zones.Ad);
                                }
                                else
                                {
                                    _log.AddText( "Return the minimum date value as as a fallback", true);
                                    expires = Tuple.Create(DateTime.MinValue, Zones.Unknown);
                                }
                            }
                        }
                    }
                    else
                    {
                        // Reached when the registry key was missing, so no policy applies.
                        _log.AddText( "Nothing to do. dynamicPasswordExpiry was not loaded.", true);

                        expires = Tuple.Create(DateTime.MinValue, Zones.Unknown);
                    }
                }
            }
            // Every path assigns expires before this point, so one log entry and one return serve
            // them all.
            _log.AddText( $"Returning {Common.GetStringFromDate(expires.Item1, false)} - {expires.Item2}", true);
            _log.AddLineBlank();
            return expires;
        }

    }
}
