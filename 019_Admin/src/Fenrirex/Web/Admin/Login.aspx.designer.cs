namespace Fenrirex.Web.Admin
{
    public partial class Login
    {
        /// <summary>
        /// login control.
        /// </summary>
        protected global::System.Web.UI.HtmlControls.HtmlForm login;
    }
}
