// Stand-in for DotNetBrowser.Wpf's BrowserView: the stand-in browser renders no page, so the view
// shows the address it is at.
using System.Windows.Controls;
using DotNetBrowser.Browser;

namespace DotNetBrowser.Wpf
{
    public class BrowserView : ContentControl
    {
        public void InitializeFrom(IBrowser browser)
        {
            browser.Navigation.Navigated += url => Dispatcher.BeginInvoke(new System.Action(() => Content = url));
        }
    }
}
