using System.Net;

using Microsoft.IdentityServer.Web.Authentication.External;

namespace Fenrirex.ADFS.Agent
{
    /// <summary>
    /// The page AD FS shows for this adapter: the passcode form from the embedded PasscodeForm.html.
    /// State 0 asks for the passcode; state 1 asks again under the error text. The form posts its
    /// passcode as ChallengeQuestionAnswer, which ValidateProofData reads back.
    /// </summary>
    public class MyPresentationForm : IAdapterPresentationForm
    {
        private const string ErrorText = "The passcode could not be verified. Please try again.";

        private readonly int _state;
        private readonly string _accountName;

        public MyPresentationForm(int state, string accountName)
        {
            _state = state;
            _accountName = accountName;
        }

        public string GetFormHtml(int lcid)
        {
            return Common.GetEmbeddedResource("PasscodeForm.html")
                .Replace("%AccountName%", WebUtility.HtmlEncode(_accountName ?? string.Empty))
                .Replace("%ErrorText%", _state == 1 ? ErrorText : string.Empty);
        }

        public string GetFormPreRenderHtml(int lcid)
        {
            return null;
        }

        public string GetPageTitle(int lcid)
        {
            return "Fenrirex Multi-Factor Authentication";
        }
    }
}
