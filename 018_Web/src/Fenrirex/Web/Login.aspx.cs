/*
 * Handles the sign-in page. On render it picks the label for the code field, and on postback it
 * checks the posted username and passcode through the configured membership provider, issuing the
 * forms ticket and redirecting on success. IsValidAlternateLogin decides from the query string
 * whether a known user may use the password login instead. Two static page methods give the
 * browser the login settings and a user's technologies, and all logging shares one lazily created
 * log.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using Fenrirex.Core;
using System.Diagnostics;
using System.Web.Services;

namespace Fenrirex.Web
{
    public class Login : System.Web.UI.Page
    {
        /// <summary>
        /// Label for the code field; it stays "Passcode" unless the password branch in OnPreRender
        /// replaces it.
        /// </summary>
        public string PassText = "Passcode";

        /// <summary>
        /// These static instances are created once per application domain and shared by every
        /// request.
        /// </summary>
        public static Config SiteConfig = new Config();
        public static LoginSettings LoginSettings = new LoginSettings();
        /// <summary>
        /// Settings for the password technology, returned when the client asks for the alternate
        /// login.
        /// </summary>
        public static LoginSettings AlternateLoginSettings = new LoginSettings(PortalLogonTechnologies.Password);
        private static Logfile _log;

        protected HtmlForm login;


        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);

            InitialiseLog();
            _log.AddHeader1("OnPreRender");

            try
            {
                if (!EventLog.SourceExists(EventLogs.FenrirexSSP))
                {
                    EventLog.CreateEventSource(EventLogs.FenrirexSSP, "Application");
                }

                // A configured label text takes precedence; an empty setting keeps "Password".
                if (SiteConfig.PinTechnology == "Password" || IsValidAlternateLogin())
                {
                    PassText = "Password";
                    if (!String.IsNullOrEmpty(SiteConfig.PasswordLabelText))
                    {
                        PassText = SiteConfig.PasswordLabelText;
                    }
                }

                if (Page.IsPostBack)
                {
                    // If validation fails, nothing else happens here, so the page simply renders
                    // again.
                    string username = Request.Form["username"];
                    string passcode = Request.Form["password"];

                    // Validate the user using a mix of PIN and Password.
                    if (Membership.ValidateUser(username, passcode))
                    {
                        // Redirect back to the url that was originally asked for.
                        FormsAuthentication.RedirectFromLoginPage(username, false);
                    }
                }
            }
            catch (Exception ex)
            {
                _log.AddText(String.Format("An error occurred rendering the login page. {0}{1}", Environment.NewLine, ex), true);
                throw new ApplicationException("An error occurred rendering the login page.", ex);
            }
        }

        /// <summary>
        /// Returns true only when the query string has an al key and a u username, the user exists,
        /// and Common.CanUseAlternateLogin allows it; any missing piece returns false.
        /// </summary>
        public bool IsValidAlternateLogin()
        {
            if (!Request.QueryString.HasKeys())
                return false;

            // Only the presence of the key matters: "?al=" with an empty value still passes this
            // check.
            if (Request.QueryString["al"] == null)
                return false;


            var username = Request.QueryString["u"];
            if (username == null)
                return false;

            var user = Common.GetCurrentUser(username);

            if (!user.Exists)
                return false;

            return Common.CanUseAlternateLogin(user);
        }

        [WebMethod]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public static LoginSettings GetLoginSettings(bool isAlternate)
        {
            InitialiseLog();
            _log.AddHeader1("GetLoginSettings");

            // Both results are static instances shared by every caller.
            if (isAlternate)
            {
                _log.AddText("Returning alternate login settings.", true);
                return AlternateLoginSettings;
            }

            return LoginSettings;
        }

        [WebMethod]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public static UserTechnologies GetTechnologies(string username)
        {
            InitialiseLog();
            _log.AddHeader1("GetTechnologies");
            // The username is logged exactly as received, before any lookup.
            _log.AddText("Received Values           username: " + username, true);

            UserTechnologies tech;

            try
            {
                tech = Common.GetUserTechnologies(username);

                _log.AddText(String.Format("UserTechnologies Loaded ({0})", tech), true);
            }
            catch (Exception e1)
            {
                // Errors never reach the client as exceptions; the client gets a UserTechnologies
                // with error set, and event 3734 is written.
                tech = new UserTechnologies();
                tech.error = true;

                _log.AddText(String.Format("An error occurred returning the list of user technologies.{0}{1}", Environment.NewLine, e1), true);
                EventLog.WriteEntry(EventLogs.FenrirexSSP, "An error occurred returning the list of user technologies. Check the web.config settings." + Environment.NewLine + e1.Message, EventLogEntryType.Error, 3734);
            }

            return tech;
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
