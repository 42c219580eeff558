using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.DirectoryServices;
using System.Linq;
using Fenrirex.Core;
using Fenrirex.PasswordSecurity;

namespace Fenrirex.ServiceCores
{
    /// <summary>
    /// Password Security Management remediation, run by the server service: finds the accounts
    /// whose password another account shares, is in the breach database or is blank (from the hash
    /// database that the domain controller agents fill), whose password expires or has expired under
    /// the password policy, and the AD and MFA accounts not used for the set number of days. Each
    /// account found gets the remediation action its setting names, an event and the alerts the
    /// alert settings ask for. The PSM users of the PSM-enabled domains are handled (all enabled
    /// users where no PSM group is set), less the members of the exclusion group.
    /// </summary>
    public class Remediation
    {
        private readonly GlobalSettings _globalSettings;
        private readonly DomainControllerManager _domainControllerManager;
        private readonly EventLog _eventLog;
        private readonly Logfile _log;
        private AlertManager _alertManager;

        public Remediation(GlobalSettings globalSettings, DomainControllerManager domainControllerManager, EventLog eventLog, Logfile log)
        {
            if (globalSettings == null) throw new ArgumentNullException("globalSettings");
            if (domainControllerManager == null) throw new ArgumentNullException("domainControllerManager");
            if (eventLog == null) throw new ArgumentNullException("eventLog");
            if (log == null) throw new ArgumentNullException("log");

            _globalSettings = globalSettings;
            _domainControllerManager = domainControllerManager;
            _eventLog = eventLog;
            _log = log;
        }

        private AlertManager Alerts
        {
            get { return _alertManager ?? (_alertManager = new AlertManager(_log)); }
        }

        /// <summary>
        /// Deletes from each PSM-enabled domain's hash database the entries of accounts that are
        /// no longer in the directory, so that their old passwords count as nobody's.
        /// </summary>
        public void SyncHashDatabase()
        {
            _log.AddHeader1("Remediation.SyncHashDatabase");
            foreach (string domain in _globalSettings.PsmEnabledDomains ?? new string[0])
            {
                using (HashDatabase database = OpenHashDatabase(domain))
                {
                    if (database == null) continue;

                    HashSet<string> accounts = GetUserGuids(domain);
                    foreach (string userGuid in database.GetUserHashes().Keys.Where(userGuid => !accounts.Contains(userGuid)).ToList())
                    {
                        database.RemoveUserHash(userGuid);
                        _log.AddText(string.Format("Removed the hash of the deleted account {0} from the hash database of {1}.", userGuid, domain));
                        _eventLog.WriteEntry(string.Format("The password hash of the deleted account {0} was removed from the hash database of the domain {1}.", userGuid, domain), EventLogEntryType.Information, 1961);
                    }
                }
            }
            _log.AddLineBlank();
        }

        /// <summary>
        /// Accounts whose password hash another account also holds.
        /// </summary>
        public void ProcessSharedPasswords()
        {
            _log.AddHeader1("Remediation.ProcessSharedPasswords");
            ProcessHashes(AlertManager.AlertType.SharedPassword, _globalSettings.AccountSharedPasswordAction, hashes =>
            {
                HashSet<string> shared = new HashSet<string>(hashes.Values.GroupBy(hash => hash, StringComparer.OrdinalIgnoreCase).Where(group => group.Count() > 1).Select(group => group.Key), StringComparer.OrdinalIgnoreCase);
                return hash => shared.Contains(hash);
            });
        }

        /// <summary>
        /// Accounts whose password hash is in the offline breach database of the program folder.
        /// </summary>
        public void ProcessBreachedPasswords()
        {
            _log.AddHeader1("Remediation.ProcessBreachedPasswords");
            OfflineBreachDatabase breachDatabase = new OfflineBreachDatabase(Fenrirex.Core.Common.GetProgramFolder());
            _log.AddText(string.Format("Offline breach database: {0}", breachDatabase.DatabaseType));
            ProcessHashes(AlertManager.AlertType.BreachedPassword, _globalSettings.AccountBreachedPasswordAction, hashes => breachDatabase.HashExists);
        }

        /// <summary>
        /// Accounts whose password is blank; no action is set for them, so they get an event.
        /// </summary>
        public void ProcessBlankPasswords()
        {
            _log.AddHeader1("Remediation.ProcessBlankPasswords");
            string blankPasswordHash;
            using (MD4 md4 = new MD4())
            {
                blankPasswordHash = md4.GetNtlmPasswordHash(string.Empty);
            }
            ProcessHashes(AlertManager.AlertType.BlankPassword, AccountAction.None, hashes => hash => string.Equals(hash, blankPasswordHash, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// The midnight work of PSM: passwords that expire within the alert days get an alert,
        /// those that the password policy says have expired must be changed at the next logon, and
        /// AD accounts not used within the dormant days get the dormant action.
        /// </summary>
        public void ProcessExpiredPasswordsDormantAdAccounts()
        {
            _log.AddHeader1("Remediation.ProcessExpiredPasswordsDormantAdAccounts");
            DynamicPasswordExpiry passwordExpiry = new DynamicPasswordExpiry(_log);
            DateTime now = DateTime.Now;

            foreach (string domain in _globalSettings.PsmEnabledDomains ?? new string[0])
            {
                List<string> expiring = new List<string>();
                List<string> dormant = new List<string>();

                foreach (User user in GetPsmUsers(domain))
                {
                    using (user)
                    {
                        // MaxValue is a password that never expires, MinValue one without a date.
                        DateTime expires = passwordExpiry.GetPasswordExpiryInfo(user).Item1;
                        if (expires != DateTime.MaxValue && expires != DateTime.MinValue)
                        {
                            int daysToExpire = (expires - now).Days;
                            if (expires < now)
                            {
                                if (!user.MustChangePasswordAtNextLogonAD)
                                {
                                    Remediate(user, AlertManager.AlertType.ExpiringPassword, AccountAction.MustChangeAtNextLogon, "has an expired password");
                                }
                            }
                            else if (daysToExpire <= _globalSettings.AlertAdPasswordExpiresDays)
                            {
                                Alerts.SendUserManagerBreachSharedExpiringDormantAlert(user, AlertManager.AlertType.ExpiringPassword, daysToExpire);
                                expiring.Add(user.ToString());
                            }
                        }

                        if (IsDormant(user.LastLogonAd, user.CreatedDateAD, _globalSettings.AlertDormantAdDays, now))
                        {
                            Remediate(user, AlertManager.AlertType.DormantAd, _globalSettings.AccountAdDormantAction, string.Format("was not used within {0} days", _globalSettings.AlertDormantAdDays));
                            dormant.Add(user.ToString());
                        }
                    }
                }

                Alerts.SendAdministratorBreachSharedExpiringDormantAlert(expiring, domain, AlertManager.AlertType.ExpiringPassword);
                Alerts.SendAdministratorBreachSharedExpiringDormantAlert(dormant, domain, AlertManager.AlertType.DormantAd);
            }
            _log.AddLineBlank();
        }

        /// <summary>
        /// MFA accounts of every domain not used for an MFA logon within the dormant days get the
        /// dormant MFA action.
        /// </summary>
        public void ProcessDormantMfaAccounts()
        {
            _log.AddHeader1("Remediation.ProcessDormantMfaAccounts");
            DateTime now = DateTime.Now;

            foreach (string domain in _domainControllerManager.DomainDnsNames)
            {
                List<string> dormant = new List<string>();
                using (DirectorySearcher searcher = _domainControllerManager.GetDomainSearcher(domain))
                {
                    searcher.Filter = string.Format("(&(objectCategory=person)(objectClass=user)({0}=FenrirexEnabled:1))", ActiveDirectoryConnection.CustomLDAPAttributeEnabled);
                    searcher.PropertiesToLoad.Add("distinguishedName");
                    searcher.PageSize = 1500;
                    using (SearchResultCollection results = searcher.FindAll())
                    {
                        foreach (SearchResult result in results)
                        {
                            using (User user = new User(result.Properties["distinguishedName"][0].ToString()))
                            {
                                user.LoadProtected();
                                if (!IsExcluded(user) && IsDormant(user.GetLastLogonMfa(ApplicationProviderLibraries.All), user.CreatedDateAD, _globalSettings.AlertDormantMfaDays, now))
                                {
                                    Remediate(user, AlertManager.AlertType.DormantMfa, _globalSettings.AccountMfaDormantAction, string.Format("made no MFA logon within {0} days", _globalSettings.AlertDormantMfaDays));
                                    dormant.Add(user.ToString());
                                }
                            }
                        }
                    }
                }
                Alerts.SendAdministratorBreachSharedExpiringDormantAlert(dormant, domain, AlertManager.AlertType.DormantMfa);
            }
            _log.AddLineBlank();
        }

        /// <summary>
        /// For each PSM-enabled domain with a hash database: the PSM users whose stored hash the
        /// selector (made from all the domain's hashes) picks get the action, then the
        /// administrators get the domain's list.
        /// </summary>
        private void ProcessHashes(AlertManager.AlertType type, AccountAction action, Func<Dictionary<string, string>, Func<string, bool>> selector)
        {
            foreach (string domain in _globalSettings.PsmEnabledDomains ?? new string[0])
            {
                using (HashDatabase database = OpenHashDatabase(domain))
                {
                    if (database == null) continue;

                    Dictionary<string, string> hashes = database.GetUserHashes();
                    Func<string, bool> isAffected = selector(hashes);
                    List<string> accounts = new List<string>();
                    foreach (KeyValuePair<string, string> entry in hashes.Where(entry => isAffected(entry.Value)).ToList())
                    {
                        using (User user = GetPsmUser(domain, entry.Key))
                        {
                            if (user == null) continue;

                            Remediate(user, type, action, "has a " + type.ToString().Replace("Password", " password").ToLower());
                            accounts.Add(user.ToString());
                        }
                    }
                    Alerts.SendAdministratorBreachSharedExpiringDormantAlert(accounts, domain, type);
                }
            }
            _log.AddLineBlank();
        }

        /// <summary>
        /// Takes the action on the account (an MFA account for the dormant MFA alert, else the AD
        /// account), writes the event and alerts the user and manager.
        /// </summary>
        private void Remediate(User user, AlertManager.AlertType type, AccountAction action, string finding, int daysToExpire = 0)
        {
            _log.AddText(string.Format("The account {0} {1}. Action: {2}", user, finding, action));
            bool mfa = type == AlertManager.AlertType.DormantMfa;

            if (action == AccountAction.MustChangeAtNextLogon && mfa)
            {
                user.PinGridMIPMustChange = true;
                user.PinPhraseAnswersMustChange = true;
                user.PinPassPINMustChange = true;
                user.YubiKeyOtpPinMustChange = true;
            }
            else if (action == AccountAction.MustChangeAtNextLogon)
            {
                user.MustChangePasswordAtNextLogonAD = true;
            }
            else if (action == AccountAction.DisableAccount && mfa)
            {
                user.Enabled = false;
            }
            else if (action == AccountAction.DisableAccount)
            {
                user.EnabledAD = false;
            }

            if (action != AccountAction.None)
            {
                user.Save();
            }

            _eventLog.WriteEntry(string.Format("Password Security Management: the account {0} {1}. Action taken: {2}.", user, finding, action), EventLogEntryType.Warning, 2115);
            Alerts.SendUserManagerBreachSharedExpiringDormantAlert(user, type, daysToExpire);
        }

        /// <summary>
        /// True where days is set and neither the last use nor the account's creation is within
        /// that many days.
        /// </summary>
        private static bool IsDormant(DateTime lastUsed, DateTime created, int days, DateTime now)
        {
            return days > 0 && lastUsed < now.AddDays(-days) && created < now.AddDays(-days);
        }

        private bool IsExcluded(User user)
        {
            return _globalSettings.PsmRemediationAndAlertsExclusionGroupEnabled && user.IsAccountInRole(Roles.PSMExclusion);
        }

        /// <summary>
        /// The enabled users of the domain that PSM handles, each loaded; the caller disposes them.
        /// </summary>
        private IEnumerable<User> GetPsmUsers(string domain)
        {
            foreach (string distinguishedName in Singleton.Instance().Connection.GetEnabledAdUserDistinguishedNamesInDomain(domain))
            {
                User user = LoadPsmUser(distinguishedName);
                if (user != null) yield return user;
            }
        }

        /// <summary>
        /// The enabled account of the domain with this objectGUID, loaded, where PSM handles it;
        /// else null.
        /// </summary>
        private User GetPsmUser(string domain, string userGuid)
        {
            using (DirectorySearcher searcher = _domainControllerManager.GetDomainSearcher(domain))
            {
                searcher.Filter = string.Format("(&(objectCategory=person)(objectClass=user)(!(userAccountControl:1.2.840.113556.1.4.803:=2))(objectGUID={0}))", ActiveDirectoryTools.GetLDAPFilterStringFromGUID(new Guid(userGuid)));
                searcher.PropertiesToLoad.Add("distinguishedName");
                SearchResult result = searcher.FindOne();
                return result == null ? null : LoadPsmUser(result.Properties["distinguishedName"][0].ToString());
            }
        }

        private User LoadPsmUser(string distinguishedName)
        {
            User user = new User(distinguishedName);
            user.LoadBasic();
            if ((!_globalSettings.PsmUsersGroupEnabled || user.IsAccountInRole(Roles.PSM)) && !IsExcluded(user)) return user;

            user.Dispose();
            return null;
        }

        /// <summary>
        /// The objectGUIDs of all the domain's user accounts, in the form the hash database keeps.
        /// </summary>
        private HashSet<string> GetUserGuids(string domain)
        {
            HashSet<string> guids = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            using (DirectorySearcher searcher = _domainControllerManager.GetDomainSearcher(domain))
            {
                searcher.Filter = "(&(objectCategory=person)(objectClass=user))";
                searcher.PropertiesToLoad.Add("objectGUID");
                searcher.PageSize = 1500;
                using (SearchResultCollection results = searcher.FindAll())
                {
                    foreach (SearchResult result in results)
                    {
                        guids.Add(new Guid((byte[])result.Properties["objectGUID"][0]).ToString());
                    }
                }
            }
            return guids;
        }

        /// <summary>
        /// The domain's hash database, loaded; null where it has none or it does not load.
        /// </summary>
        private HashDatabase OpenHashDatabase(string domain)
        {
            HashDatabase database = new HashDatabase(domain, _globalSettings, _domainControllerManager, _log);
            database.Load();
            if (database.Loaded) return database;

            _log.AddText("No hash database could be loaded for the domain " + domain + ".");
            database.Dispose();
            return null;
        }
    }
}
