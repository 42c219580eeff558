/*
 * Serves token requests by choosing a PIN technology from the "type" query value. It hands the
 * context and a shared log to the matching ProcessToken method.
 */
using Fenrirex.Core;
using System;
using System.Web;

namespace Fenrirex.Web.Admin
{
    public class GetToken : IHttpHandler
    {
        /// <summary>
        /// The log is static and created on first use, so reused handler instances all write to one
        /// log.
        /// </summary>
        private static Logfile _log;

        public void ProcessRequest(HttpContext context)
        {
            InitialiseLog();
            _log.AddHeader1("ProcessRequest");
            var tokenType = context.Request.QueryString["type"];
            // A missing or empty type falls back to the grid token, and the switch lowercases the
            // value, so "PinPhrase" selects the phrase token.
            if (string.IsNullOrEmpty(tokenType))
            {
                tokenType = "pingrid";
            }
            switch (tokenType.ToLower())
            {
                case "pingrid":
                    ProcessToken.GetPinGridToken(context, _log);
                    break;
                case "pinphrase":
                    ProcessToken.GetPinPhraseToken(context, _log);
                    break;
                case "pinpass":
                    ProcessToken.GetPinPassToken(context, _log);
                    break;
                default:
                    throw new Exception("Token type was not pingrid, pinphrase or pinpass.");
            }
        }
        public bool IsReusable
        {
            get { return true; }
        }
        private static void InitialiseLog()
        {
            if (_log == null)
            {
                _log = Singleton.Instance().GetLogfile("FenrirexWebAdmin-{0}.log", false);
            }
        }
    }
}
