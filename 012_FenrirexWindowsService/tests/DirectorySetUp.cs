using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using Fenrirex.Core;
using Xunit;

namespace Fenrirex.Tests
{
    /// <summary>
    /// What the server parts' tests do to the directory that tools/directory.sh runs before they
    /// run, as the console would; this file is shared by the test projects of 012, 014, 018, 019 and 025.
    /// </summary>
    public static class DirectorySetUp
    {
        /// <summary>
        /// What the console's directory and certificate wizards do on a directory that holds no
        /// server certificate yet: the Fenrirex groups and storage, and the settings with the
        /// certificate tools/certificate.sh made and a new key secured by it.
        /// </summary>
        public static void SetUp(string domain)
        {
            ActiveDirectoryConnection connection = Singleton.Instance().Connection;
            var settings = new GlobalSettings();
            if (connection.DirectoryConfigured()) settings.Load();
            if (!string.IsNullOrEmpty(settings.FenrirexServerCertificate)) return;

            if (!settings.LoadedBasic) settings.LoadDefaultSettings();
            using (var certificate = new AsymmetricCrypto())
            {
                certificate.FromThumbprint(File.ReadAllText(Path.Combine(Environment.GetEnvironmentVariable("FENRIREX_RUN"), "server-certificate.thumbprint")).Trim());
                settings.FenrirexServerCertificate = certificate.GetBase64Cert(X509ContentType.Cert);
                settings.SecuredSymmetricKey = certificate.EncryptString(SymmetricCrypto.CreateEncryptionKeyString());
            }
            var output = new StringBuilder();
            Assert.True(connection.InitialiseDirectory(domain, settings, output), output.ToString());
            settings.Save();
        }

        /// <summary>Makes the directory account a Fenrirex user as the console does: enabled and valid from now on with no end; returns it read again.</summary>
        public static User NewFenrirexUser(string account)
        {
            var user = new User(account);
            user.LoadProtected();
            user.Enabled = true;
            user.ValidFrom = DateTime.Now;
            user.ValidTo = new DateTime(9998, 12, 31);
            user.Create();
            user.LoadProtected();
            return user;
        }

        /// <summary>Sets these global settings (by name) in the directory, leaving the others as they are.</summary>
        public static void ChangeSettings(Dictionary<string, object> values)
        {
            GlobalSettings settings = Singleton.Instance().GetGlobalSettingsNoCache();
            foreach (var value in values)
                typeof(GlobalSettings).GetProperty(value.Key).SetValue(settings, value.Value);
            settings.Save();
        }

        /// <summary>A loopback port that nothing listens on.</summary>
        public static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }
    }

    /// <summary>
    /// The server service's licence channel, which the portals ask before they check a password:
    /// without a licence the server refuses every product, and so does this.
    /// </summary>
    public class RefusingLicenceChannel : IWindowsServiceLicenceChannel
    {
        public bool IsLicenceValid(LicenceProducts product) => false;
        public Tuple<int, int> GetUsageCount(LicenceProducts product) => null;
        public Tuple<int, int> UpdateUsageCount(LicenceProducts product) => null;
    }
}
