/*
 * Reads the agent's settings from a machine policy registry key into public fields, clamps or
 * defaults each one, and records the outcome in the text log and the Windows Event log. Load reads
 * every value inside its own try block. A missing or unconvertible value therefore resets only
 * that one field to its default, and the remaining fields still load.
 * ToAuthenticationServerManagerPolicy runs Load first if it has not yet run, then copies the
 * server settings into a new manager policy. The _loaded flag is the only state the two methods
 * share, and Load can be called again to re-read every field.
 */
using System;
using System.Text;
using System.Collections.Generic;
using System.Diagnostics;

using Fenrirex.Core;


namespace  Fenrirex.ADFS.Agent
{

    /* **************************************************
     * This class stores the policy options that this 
     * process reads from the registry.
     * ************************************************ */
    public class AdfsAgentPolicy
    {
        /* ************************************************
         * #DEFINE - Registry information
         * ********************************************* */
        private const string PolicyRegistryKeyPath = @"HKEY_LOCAL_MACHINE\SOFTWARE\Policies\Fenrirex\ADFS Agent";

        /// <summary>
        /// Read from a DWORD. When true, Load also switches the text log on, even if the process
        /// settings left it off.
        /// </summary>
        public bool EnableDebugLogging;

        /// <summary>
        /// Interval in minutes, read from a DWORD. It is capped at 1440 (one day) and falls back to
        /// 60 when reading fails.
        /// </summary>
        public TimeSpan FenrirexServerRefreshTime;
        /// <summary>
        /// Timeout in seconds, read from a DWORD. It is capped at 20 and falls back to 5 when
        /// reading fails.
        /// </summary>
        public TimeSpan FenrirexServerAccessTimeout;
        /// <summary>
        /// Holds trimmed, de-duplicated names that passed the DNS name check. It is null, not an
        /// empty array, when no name survives or the read fails.
        /// </summary>
        public string[] FenrirexServerNames;
        /// <summary>
        /// Stored as REG_SZ text and parsed as an integer. It falls back to 14443.
        /// </summary>
        public int FenrirexServerPort;

        /// <summary>
        /// Read from a DWORD. It defaults to false when reading fails.
        /// </summary>
        public bool DisableDeviceless;

        // Require a passcode from every user, not only from users flagged for MFA.
        public bool RequireMFA;

        /// <summary>
        /// Cast straight from a DWORD. Any integer converts without error, and only 0 to 4 match a
        /// named member.
        /// </summary>
        public AuthenticationTechnologies AuthenticationTechnology;
        /// <summary>
        /// Auto takes the implicit value 0, so the registry default of 0 maps to Auto.
        /// </summary>
        public enum AuthenticationTechnologies : int { Auto, PINgrid = 1, PINphrase = 2, PINpass = 3, Disabled = 4 }

        /// <summary>
        /// Set at the end of Load. ToAuthenticationServerManagerPolicy checks it to decide whether
        /// to load first.
        /// </summary>
        private bool _loaded = false;


        /* *************************************************
         * Constructor
         * ************************************************* */
        public AdfsAgentPolicy()
        {
        }

        /* *************************************************
         * Load settings from the registry policy keys.
         * ************************************************* */
        public void Load() 
        {
            Common.Log.AddHeader1("Load");

            // One registry wrapper for the policy key is shared by every read below.
            Registry registry = new Registry(PolicyRegistryKeyPath);

            // Each setting has its own try/catch, so one bad value falls back to its default
            // without stopping the others.
            try
            {
                // Dword
                EnableDebugLogging = Convert.ToBoolean((int)registry.GetValue("EnableDebugLogging", Microsoft.Win32.RegistryValueKind.DWord, false));
                Common.Log.AddText("Policy                 EnableDebugLogging: " + EnableDebugLogging.ToString(), true);

                // If the text log was not enabled then enable it here.
                if (!Common.Log.Enabled && EnableDebugLogging)
                {
                    // Logging is switched on after the Load header was first written, so the
                    // header is written again with a note that policy turned logging on.
                    Common.Log.Enabled = true;

                    Common.Log.AddHeader1("Load");
                    Common.Log.AddText("Debug logging enabled via policy.", true);
                }
            }
            catch
            {
                // Any failure while reading or converting this value records false.
                EnableDebugLogging = false;
                Common.Log.AddText("Policy                 EnableDebugLogging: Not Set. Using default value " + EnableDebugLogging.ToString(), true);
            }

            try
            {
                // DWORD - minutes
                FenrirexServerRefreshTime = TimeSpan.FromMinutes(Convert.ToInt32(registry.GetValue("FenrirexServerRefreshTime", Microsoft.Win32.RegistryValueKind.DWord, 60)));
                // Only an upper limit applies. For example, 2000 in the registry becomes 1440
                // minutes, while 30 stays 30.
                if (FenrirexServerRefreshTime > TimeSpan.FromMinutes(1440))
                {
                    Common.Log.AddText("Limiting FenrirexServerRefreshTime to 1440 minutes", true);
                    FenrirexServerRefreshTime = TimeSpan.FromMinutes(1440);
                }
                Common.Log.AddText("Policy                 FenrirexServerRefreshTime: " + FenrirexServerRefreshTime.TotalMinutes.ToString() + " minutes", true);
            }
            catch
            {
                // Any read or conversion failure restores the 60-minute default.
                FenrirexServerRefreshTime = TimeSpan.FromMinutes(60);
                Common.Log.AddText("Policy                 FenrirexServerRefreshTime: Not Set. Using default value " + FenrirexServerRefreshTime.TotalMinutes.ToString() + " minutes", true);
            }

            try
            {
                // DWORD - seconds
                FenrirexServerAccessTimeout = TimeSpan.FromSeconds(Convert.ToInt32(registry.GetValue("FenrirexServerAccessTimeout", Microsoft.Win32.RegistryValueKind.DWord, 5)));
                // This is logged before the clamp below. A registry value of 30 shows here as 30
                // seconds, although 20 is what gets stored.
                Common.Log.AddText("Policy                 FenrirexServerAccessTimeout: " + FenrirexServerAccessTimeout.TotalSeconds.ToString() + " seconds", true);

                // For example, 30 becomes 20 seconds, and 15 is kept unchanged.
                if (FenrirexServerAccessTimeout > TimeSpan.FromSeconds(20))
                {
                    Common.Log.AddText("Limiting FenrirexServerAccessTimeout to 20 seconds", true);
                    FenrirexServerAccessTimeout = TimeSpan.FromSeconds(20);
                }
            }
            catch
            {
                // Any read or conversion failure restores the 5-second default.
                FenrirexServerAccessTimeout = TimeSpan.FromSeconds(5);
                Common.Log.AddText("Policy                 FenrirexServerAccessTimeout: Not Set. Using default value " + FenrirexServerAccessTimeout.TotalSeconds.ToString() + " seconds", true);
            }

            try
            {
                // REG_SZ - Comma separated entries.
                string serverNames = (string)registry.GetValue("FenrirexServerNames", Microsoft.Win32.RegistryValueKind.String, String.Empty);
                Common.Log.AddText("Policy                 FenrirexServerNames: " + serverNames, true);

                List<string> stringList = new List<string>();

                // Example: " srv1, ,srv1,srv2" yields srv1 and srv2, provided both pass the DNS
                // check. The blank entry is skipped and the second srv1 is dropped.
                foreach (string serverString in serverNames.Split(','))
                {
                    string serverCleaned = serverString.Trim();

                    // List.Contains compares case-sensitively, so "SRV1" and "srv1" are both kept.
                    if (! String.IsNullOrEmpty(serverCleaned) && ! stringList.Contains(serverCleaned))
                    {
                        // A name that fails the check is logged as a warning and left out. The
                        // other names are still kept.
                        if (Fenrirex.Core.Common.IsValidDnsName(serverCleaned))
                        {
                            stringList.Add(serverCleaned);
                        }
                        else
                        {
                            Common.Log.AddText("WARNING - Invalid DNS entry: " + serverCleaned, true);
                        }
                    }
                }

                // An empty list becomes null, so consumers see no servers configured rather than
                // an empty array.
                FenrirexServerNames = stringList.Count > 0 ? stringList.ToArray() : null;
            }
            catch
            {
                // Any exception, including one from a non-string value, leaves no servers
                // configured.
                FenrirexServerNames = null;
                Common.Log.AddText("Policy                 FenrirexServerNames: Not Set. Using default value Nothing", true);
            }

            try
            {
                // REG_SZ
                FenrirexServerPort = Convert.ToInt32(registry.GetValue("FenrirexServerPort", Microsoft.Win32.RegistryValueKind.String, "14443"));
                Common.Log.AddText("Policy                 FenrirexServerPort: " + FenrirexServerPort.ToString(), true);
            }
            catch
            {
                // The fallback also covers text that is not a number, such as "abc".
                FenrirexServerPort = 14443;
                Common.Log.AddText("Policy                 FenrirexServerPort: Not Set. Using default value '" + FenrirexServerPort.ToString() + "'", true);
            }

            try
            {
                // DWORD
                AuthenticationTechnology = (AuthenticationTechnologies)Convert.ToInt32(registry.GetValue("AuthenticationTechnology", Microsoft.Win32.RegistryValueKind.DWord, 0));
                Common.Log.AddText("Policy                 AuthenticationTechnology: " + AuthenticationTechnology.ToString(), true);
            }
            catch
            {
                // Any read or conversion failure selects Auto.
                AuthenticationTechnology = AuthenticationTechnologies.Auto;
                Common.Log.AddText("Policy                 AuthenticationTechnology: Not Set. Using default value '" + AuthenticationTechnology.ToString() + "'", true);
            }

            try
            {
                // Dword
                DisableDeviceless = Convert.ToBoolean((int)registry.GetValue("DisableDeviceless", Microsoft.Win32.RegistryValueKind.DWord, false));
                Common.Log.AddText("Policy                 DisableDeviceless: " + DisableDeviceless.ToString(), true);
            }
            catch
            {
                // Any read or conversion failure leaves the deviceless option enabled, that is,
                // false.
                DisableDeviceless = false;
                Common.Log.AddText("Policy                 DisableDeviceless: Not Set. Using default value '" + DisableDeviceless.ToString() + "'", true);
            }

            try
            {
                // Dword
                RequireMFA = Convert.ToBoolean((int)registry.GetValue("RequireMFA", Microsoft.Win32.RegistryValueKind.DWord, false));
                Common.Log.AddText("Policy                 RequireMFA: " + RequireMFA.ToString(), true);
            }
            catch
            {
                // Any read or conversion failure turns RequireMFA off. ValidateProofData then
                // relies on the per-user MFA flag.
                RequireMFA = false;
                Common.Log.AddText("Policy                 RequireMFA: Not Set. Using default value '" + RequireMFA.ToString() + "'", true);
            }


            Common.Log.AddText("Setting Loaded = True", true);
            // Set only after every field has been assigned, so a later lazy load in
            // ToAuthenticationServerManagerPolicy is skipped.
            _loaded = true;

            // Collects one line per setting for the single Event log entry written below.
            StringBuilder sb = new StringBuilder();

            // Written into the Windows Event log to help administrators check things have started up correctly.
            sb.AppendLine("EnableDebugLogging: " + EnableDebugLogging.ToString());
            sb.AppendLine("FenrirexServerRefreshTime: " + FenrirexServerRefreshTime.ToString());
            sb.AppendLine("FenrirexServerAccessTimeout: " + FenrirexServerAccessTimeout.ToString());
            // A null server list prints as an empty value.
            sb.AppendLine("FenrirexServerNames: " + (FenrirexServerNames == null ? "": string.Join(",", FenrirexServerNames)));
            sb.AppendLine("FenrirexServerPort: " + FenrirexServerPort.ToString());
            sb.AppendLine("AuthenticationTechnology: " + AuthenticationTechnology.ToString());
            sb.AppendLine("DisableDeviceless: " + DisableDeviceless.ToString());
            sb.AppendLine($"RequireMFA: {RequireMFA}");

            // Written with event id 1842 under the agent's event source, which
            // MyAdapter.Initialise creates if it is absent.
            EventLog.WriteEntry("Fenrirex ADFS Agent", String.Format("Fenrirex ADFS Agent settings loaded. {0}{1}", Environment.NewLine, sb), EventLogEntryType.Information, 1842);
            Common.Log.AddLineBlank();
        }

        /* ******************************************************
         * Method gets an AuthenticationServerManagerPolicy type
         * ****************************************************** */
        public AuthenticationServerManagerPolicy ToAuthenticationServerManagerPolicy()
        {

            Common.Log.AddHeader1("ToAuthenticationServerManagerPolicy");
            Common.Log.AddText("Loaded: " + _loaded.ToString(), true);

            // Loads lazily, so callers need not call Load first. After the first load, values are
            // not re-read here.
            if (!_loaded)
            {
                Load();
            }

            // Each call builds a new policy object that shares the process-wide text log.
            AuthenticationServerManagerPolicy asmp = new AuthenticationServerManagerPolicy(Common.Log);

            // Only the server connection settings are copied. The MFA, deviceless, technology and
            // logging options stay on this object.
            asmp.FenrirexServerNames = FenrirexServerNames;
            asmp.FenrirexServerPort = FenrirexServerPort;
            asmp.FenrirexServerRefreshTime = FenrirexServerRefreshTime;
            asmp.FenrirexServerAccessTimeout = FenrirexServerAccessTimeout;
            // Fixed at 10 seconds and not read from policy.
            asmp.DomainAccessTimeout = TimeSpan.FromSeconds(10);
            // Always set to an empty string and not read from policy.
            asmp.ExternalAccessServerAddress = string.Empty;

            Common.Log.AddText("Properties have been set.", true);
            Common.Log.AddLineBlank();

            return asmp;
        }

    }
}
