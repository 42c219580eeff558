using System.Windows.Interop;

namespace Fenrirex.WDA.CredentialProvider.Oidc;

public partial class BrowserLogon
{
    /// <summary>
    /// Shows the browser window over the caller's window (BrowserState.Owner) on this STA thread
    /// until it closes; the window leaves its result in BrowserState.
    /// </summary>
    private bool ShowMainDialog()
    {
        Common.Log.AddHeader2("ShowMainDialog");

        var window = new MainWindow();
        new WindowInteropHelper(window).Owner = BrowserState.Owner;
        return window.ShowDialog() == true;
    }
}
