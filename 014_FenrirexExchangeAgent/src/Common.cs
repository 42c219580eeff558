using System;
using System.IO;
using System.Reflection;

namespace Fenrirex.ExchangeAgent
{
    /// <summary>
    /// What every request of the handler shares: the text log, the Exchange Agent policy and the
    /// authentication server manager, made on first use with the Exchange Agent's process settings.
    /// </summary>
    public static class Common
    {
        const string LogfileName = "FenrirexExchangeAgent-{0}.log";

        static readonly object _lock = new object();
        static readonly Compatibility.ProcessSettings _settings = new Compatibility.ProcessSettings(Core.ProcessType.ExchangeAgent);
        static Compatibility.AuthenticationServerManager _authenticationServerManager;

        public static Logfile Log = InitialiseLog();
        public static ExchangeAgentPolicy Policy = new ExchangeAgentPolicy();

        static Logfile InitialiseLog()
        {
            Compatibility.Singleton.Initialise(_settings);
            return Compatibility.Singleton.Instance().GetLogfile(LogfileName);
        }

        /// <summary>
        /// Made on first use, not at start, so that the logos are served while no server answers;
        /// a failed attempt is made again by the next request.
        /// </summary>
        public static Compatibility.AuthenticationServerManager AuthenticationServerManager
        {
            get
            {
                lock (_lock)
                {
                    return _authenticationServerManager ?? (_authenticationServerManager =
                        new Compatibility.AuthenticationServerManager(new Compatibility.DomainControllerManager(_settings)));
                }
            }
        }

        /// <summary>The embedded resource of that full manifest name, as base64.</summary>
        public static string GetBase64Resource(string name)
        {
            using (Stream stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(name))
            using (MemoryStream ms = new MemoryStream())
            {
                stream.CopyTo(ms);
                return Convert.ToBase64String(ms.ToArray());
            }
        }

        /// <summary>DOMAIN\account gives (account, DOMAIN); a UPN or a bare name gives (name, "").</summary>
        public static (string accountName, string domain) GetAccountNameAndDomain(string accountAndDomainName)
        {
            var parts = accountAndDomainName.Split('\\');
            return parts.Length == 2 ? (parts[1], parts[0]) : (accountAndDomainName, string.Empty);
        }
    }
}
