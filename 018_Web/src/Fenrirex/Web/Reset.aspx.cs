/*
 * Runs the password reset page. It refuses to render when resets are disabled. On postback it
 * either creates a reset code for the named user or, when a code was posted, signs in with it
 * through the membership provider. The outcome is left in UsernameValue and StatusValue, and a
 * static page method returns the shared login settings.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using Fenrirex.Core;
using System.Web.Services;

namespace Fenrirex.Web
{
    public class Reset : System.Web.UI.Page
    {
        public static Config WebConfig = new Config();
        public static LoginSettings LoginSettings = new LoginSettings();
        private static Logfile _log;

        protected HtmlForm reset;

        /// <summary>
        /// Set on every render that gets past the checks, so the username stays filled in between
        /// round trips.
        /// </summary>
        public string UsernameValue = "";
        /// <summary>
        /// Holds "getuser" on first load, "getcode" after a code is requested, or "failed" when the
        /// code is rejected; it stays empty after a successful sign-in.
        /// </summary>
        public string StatusValue = "";

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);

            InitialiseLog();
            _log.AddHeader1("OnPreRender");

            try
            {
                // This check runs on every request, postbacks included.
                if (WebConfig.PasswordResetOption == PasswordResetOptions.None)
                {
                    throw new ApplicationException("Password Resets have not been enabled by the administrator.");
                }

                if (Page.IsPostBack)
                {
                    string username = Request.Form["username"];
                    string passcode = Request.Form["code"];
                    string type = Request.Form["type-select"];

                    // Enum.Parse is case-sensitive here; a missing or unknown type-select value
                    // throws, and the catch below wraps it.
                    PasswordResetTypes resetType = (PasswordResetTypes)(Enum.Parse(typeof(PasswordResetTypes), type));

                    // The posted type must match the configured option: Email-only rejects SMS and
                    // SMS-only rejects Email, while any other option accepts both.
                    if (WebConfig.PasswordResetOption == PasswordResetOptions.Email && resetType == PasswordResetTypes.SMS)
                    {
                        throw new ApplicationException("Incorrect reset type (SMS) returned to the form.");
                    }

                    if (WebConfig.PasswordResetOption == PasswordResetOptions.SMS && resetType == PasswordResetTypes.Email)
                    {
                        throw new ApplicationException("Incorrect reset type (Email) returned to the form.");
                    }

                    // If the user just asked for the passcode.
                    if (String.IsNullOrEmpty(passcode))
                    {
                        // An empty or missing code means this round asks for a code, so a reset of
                        // the chosen type is created for the named user.
                        User user = Common.GetCurrentUser(username);
                        user.CreatePasswordReset(resetType);
                        StatusValue = "getcode";
                    }
                    else
                    {
                        // Validate the username and passcode.
                        if (Membership.ValidateUser(username, passcode))
                        {
                            // Redirect back to the url that was originally asked for.
                            FormsAuthentication.RedirectFromLoginPage(username, false);
                        }
                        else
                        {
                            StatusValue = "failed";
                        }
                    }
                    UsernameValue = username;
                }
                else
                {
                    // On first load the username comes from the query string and may be null.
                    UsernameValue = Request.QueryString["username"];
                    StatusValue = "getuser";
                }
            }
            catch (Exception ex)
            {
                _log.AddText("An error occurred rendering the password reset page. " + Environment.NewLine + ex.ToString(), true);
                throw new ApplicationException("An error occurred rendering the password reset page.", ex);
            }
        }

        [WebMethod]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public static LoginSettings GetLoginSettings()
        {
            InitialiseLog();
            _log.AddHeader1("GetLoginSettings");

            // Every caller gets the same static instance.
            return LoginSettings;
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
