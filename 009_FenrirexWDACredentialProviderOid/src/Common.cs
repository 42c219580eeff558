/*
 * The static constructor sets up the Fenrirex singleton from process settings and then opens the
 * log. InitialiseLog does nothing when Log is already set, so repeated calls keep one logfile.
 */
using Fenrirex.Core;

namespace Fenrirex.WDA.CredentialProvider.Oidc;

public static class Common
{
    public static Logfile Log = null!;
    static Common()
    {
        var settings = new ProcessSettings(ProcessType.Fenrirex);

        Singleton.Initialise(settings);

        InitialiseLog();
    }

    public static void InitialiseLog()
    {
        if (Log == null)
        {
            Log = Singleton.Instance().GetLogfile("CredentialProviderOidc-{0}", false);
        }
    }

}
