using System;
using System.Collections.Generic;
using System.DirectoryServices;
using System.IO;
using Fenrirex.Core;

namespace Fenrirex.WindowsService.Tests
{
    /// <summary>
    /// A test's data in the directory: accounts, a computer, the PSM hash database as the PSM
    /// set-up leaves it, and changed global settings. Dispose deletes what it made and saves the
    /// settings back as they were.
    /// </summary>
    internal sealed class TestDirectory : IDisposable
    {
        internal const string DomainDn = "DC=fenrirex,DC=test";
        internal const string HashDatabaseRootGuid = "5b0c2e61-8f3a-4c57-9d2e-1f6a7c3b9e40";

        private readonly List<DirectoryEntry> _made = new List<DirectoryEntry>();
        private readonly GlobalSettings _original = Singleton.Instance().GetGlobalSettingsNoCache();
        private readonly string _run = Guid.NewGuid().ToString("N").Substring(0, 6);

        /// <summary>The global settings, loaded afresh; Save writes them for the service too.</summary>
        internal readonly GlobalSettings Settings = Singleton.Instance().GetGlobalSettingsNoCache();

        internal void SaveSettings()
        {
            Settings.Save();
            Singleton.Instance().GetGlobalSettingsNoCache();
        }

        /// <summary>An enabled account with a mail address.</summary>
        internal User AddUser(string name)
        {
            using (DirectoryEntry users = new DirectoryEntry("LDAP://CN=Users," + DomainDn))
            {
                DirectoryEntry entry = users.Children.Add("CN=" + name + _run, "user");
                entry.Properties["sAMAccountName"].Value = name + _run;
                entry.Properties["mail"].Value = name + _run + "@fenrirex.test";
                entry.CommitChanges();
                _made.Add(entry);
                // Enabled, and needing no password: a password is set over LDAPS, whose
                // connection the directory stand-in keeps open past the test run. pwdLastSet -1
                // dates the password now; a new account's 0 means it must change at next logon.
                entry.Properties["userAccountControl"].Value = 544;
                entry.Properties["pwdLastSet"].Value = -1;
                entry.CommitChanges();
            }
            return LoadUser(name);
        }

        internal User LoadUser(string name)
        {
            User user = new User("CN=" + name + _run + ",CN=Users," + DomainDn);
            user.LoadBasic();
            return user;
        }

        internal DirectoryEntry AddComputer(string name)
        {
            using (DirectoryEntry computers = new DirectoryEntry("LDAP://CN=Computers," + DomainDn))
            {
                DirectoryEntry entry = computers.Children.Add("CN=" + name + _run, "computer");
                entry.Properties["sAMAccountName"].Value = name + _run + "$";
                entry.CommitChanges();
                _made.Add(entry);
                return entry;
            }
        }

        /// <summary>
        /// The domain's hash database, made afresh: its root in the Fenrirex storage, the Key
        /// Store holding a new key secured by the server certificate, and the domain's container.
        /// </summary>
        internal HashDatabase AddHashDatabase()
        {
            string path = "LDAP://CN=Hash Database,CN=Fenrirex,CN=System," + DomainDn;
            if (DirectoryEntry.Exists(path))
            {
                // One an interrupted run left.
                using (DirectoryEntry left = new DirectoryEntry(path)) left.DeleteTree();
            }
            using (DirectoryEntry fenrirex = new DirectoryEntry("LDAP://CN=Fenrirex,CN=System," + DomainDn))
            {
                DirectoryEntry root = fenrirex.Children.Add("CN=Hash Database", "container");
                root.Properties["displayName"].Value = HashDatabaseRootGuid;
                root.CommitChanges();
                _made.Add(root);
                DirectoryEntry keyStore = root.Children.Add("CN=Key Store", "serviceConnectionPoint");
                using (AsymmetricCrypto certificate = new AsymmetricCrypto())
                {
                    certificate.FromBase64Cert(Settings.FenrirexServerCertificate);
                    keyStore.Properties["serviceBindingInformation"].Add(certificate.EncryptString(SymmetricCrypto.CreateEncryptionKeyString()));
                }
                keyStore.CommitChanges();
                root.Children.Add("CN=" + MachineRegistry.Domain, "container").CommitChanges();
            }
            HashDatabase database = new HashDatabase(MachineRegistry.Domain, Settings, Singleton.Instance().GetDomainControllerManager(), new Logfile());
            database.Load();
            return database;
        }

        /// <summary>The account's entry read again from the directory.</summary>
        internal static int UserAccountControl(User user)
        {
            using (DirectoryEntry entry = new DirectoryEntry("LDAP://CN=" + user.AccountName + ",CN=Users," + DomainDn))
            {
                return Convert.ToInt32(entry.Properties["userAccountControl"].Value);
            }
        }

        public void Dispose()
        {
            _made.Reverse();
            foreach (DirectoryEntry entry in _made)
            {
                entry.DeleteTree();
                entry.Dispose();
            }
            _original.Save();
            Singleton.Instance().GetGlobalSettingsNoCache();
        }
    }
}
