/*
 * Handles token requests: it reads the type query value, uses pingrid when the value is missing or
 * empty, and passes the context and the shared log to the matching ProcessToken method.
 */
using System;
using System.Web;
using Fenrirex.Core;

namespace Fenrirex.Web
{
    public class GetToken : IHttpHandler
    {
        private static Logfile _log;

        public void ProcessRequest(HttpContext context)
        {
            InitialiseLog();
            _log.AddHeader1("ProcessRequest");

            string type = context.Request.QueryString["type"];
            if (String.IsNullOrEmpty(type))
            {
                type = "pingrid";
            }

            // Matching ignores case, and any other value throws instead of falling back to
            // pingrid.
            switch (type.ToLower())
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

        /// <summary>
        /// Returning true lets ASP.NET reuse one instance for many requests; the handler keeps only
        /// the static log.
        /// </summary>
        public bool IsReusable
        {
            get
            {
                return true;
            }
        }

        private static void InitialiseLog()
        {
            if (_log == null)
            {
                _log = Singleton.Instance().GetLogfile("FenrirexWeb-{0}.log", false);
            }
        }
    }
}
