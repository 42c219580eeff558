/*
 * Runs once when the application starts, calling Calendar.SetGregorianCalendar with null before
 * any request is served.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.SessionState;
using Fenrirex.Core;

namespace Fenrirex.Web
{
    public class Global : HttpApplication
    {
        protected void Application_Start(object sender, EventArgs e)
        {
            Calendar.SetGregorianCalendar(null);
        }
    }
}
