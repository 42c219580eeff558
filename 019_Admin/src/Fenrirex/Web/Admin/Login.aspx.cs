/*
 * Code-behind for the portal's login page. On each render it makes sure the event log source
 * exists and picks the label for the passcode field. On postback it checks the posted username and
 * password through the site's configured membership provider and redirects on success. Two static
 * page methods return JSON to client script: the shared login settings, and the logon technologies
 * for a username from Common.GetUserTechnologies. All of them write to one static log file that
 * InitialiseLog opens lazily, so every entry point calls it before logging.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Diagnostics;

using System.Web.Services;
using System.Web.Script.Serialization;
using System.Web.Script.Services;

using Fenrirex.Core;

namespace Fenrirex.Web.Admin
{
    public partial class Login : System.Web.UI.Page
    {
        /// <summary>
        /// Label text for the passcode field, read by the page markup. It stays "Passcode" unless
        /// the site's pin technology is "Password", in which case OnPreRender sets it to "Password"
        /// or to the configured label text when that is not empty.
        /// </summary>
        public string PassText = "Passcode";

        /// <summary>
        /// Site settings 
        /// </summary>
        public static Config SiteConfig = new Config();

        /// <summary>
        /// Client settings
        /// </summary>
        public static LoginSettings LoginSettings = new LoginSettings();

        /// <summary>
        /// Shared by every request and by the static page methods. It stays null until
        /// InitialiseLog runs, which is why each method calls InitialiseLog before its first log
        /// write.
        /// </summary>
        private static Logfile _log;

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);

            InitialiseLog();
            _log.AddHeader1("OnPreRender");

            // Any failure below is logged with its full exception text and then rethrown wrapped
            // in an ApplicationException, so the request fails instead of rendering a half-set-up
            // page.
            try
            {
                //Verify that the event log exists
                if (!EventLog.SourceExists(EventLogs.FenrirexWMP ))
                    EventLog.CreateEventSource(EventLogs.FenrirexWMP , "Application");

                if (SiteConfig.PinTechnology == "Password")
                {
                    PassText = "Password";
                    if (!String.IsNullOrEmpty(SiteConfig.PasswordLabelText))
                        PassText = SiteConfig.PasswordLabelText;
                }

                // Credentials exist only on postback. They are read by field name from the raw
                // form rather than from server controls.
                if (this.Page.IsPostBack)
                {
                    var username = Request.Form["username"];
                    var password = Request.Form["password"];

                    // Membership.ValidateUser calls the default provider named in the site's
                    // configuration. When it returns false nothing else happens and the page
                    // simply renders again.
                    if (System.Web.Security.Membership.ValidateUser(username, password))
                    {
                        // The false argument issues a non-persistent forms authentication cookie
                        // before the browser is redirected.
                        FormsAuthentication.RedirectFromLoginPage(username, false);
                    }
                }
            }
            catch (Exception ex)
            {
                _log.AddText("An error occurred rendering the login page. " + Environment.NewLine + ex.ToString(), true);
                throw new ApplicationException("An error occurred rendering the login page.", ex);
            }
        }

        [WebMethod]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public static LoginSettings GetLoginSettings(bool isAlternate)
        {
            #region Log
            InitialiseLog();

            _log.AddHeader1("GetLoginSettings");
            #endregion

            // Returns the same static instance to every caller; the isAlternate argument is not
            // read.
            return LoginSettings;
        }

        [WebMethod]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public static UserTechnologies GetTechnologies(string username)
        {
            #region Log
            InitialiseLog();

            _log.AddHeader1("GetTechnologies");
            _log.AddText("Received Values           username: " + username, true);
            #endregion

            UserTechnologies technologies;

            // Errors never reach the client as an exception. An empty username
            // (ArgumentNullException) or a logon technology outside the auto set
            // (ApplicationException) both produce an empty UserTechnologies with error set, plus
            // event 3734.
            try
            {
                technologies = Common.GetUserTechnologies(username);
                _log.AddText(String.Format("UserTechnologies Loaded ({0})", technologies), true);
            }
            catch (Exception ex)
            {
                technologies = new UserTechnologies();
                technologies.error = true;
                #region Log
                _log.AddText("An error occurred returning the list of user technologies." + Environment.NewLine + ex.ToString(), true);
                EventLog.WriteEntry(EventLogs.FenrirexWMP, "An error occurred returning the list of user technologies. Check the web.config settings." + Environment.NewLine + ex.Message, EventLogEntryType.Error, 3734);
                #endregion
            }

            return technologies;
        }

        private static void InitialiseLog()
        {
            #region Log
            // Fetches the log file only on the first call; every later call reuses the stored
            // instance.
            if (_log == null)
                _log = Fenrirex.Core.Singleton.Instance().GetLogfile(Common.LogfileName, false);
            #endregion

        }
    }
}
