/*
 * Sets the Gregorian calendar through Fenrirex.Calendar once, when the web application starts,
 * before requests run.
 */
using System;
using System.Web;

namespace Fenrirex.Web.Admin
{
    public class Global : System.Web.HttpApplication
    {
        #region Application Events

        protected void Application_Start(object sender, System.EventArgs e)
        {
            Fenrirex.Calendar.SetGregorianCalendar(null);
        }

        #endregion
    }
}
