using System;
using System.Windows;

using Fenrirex.WDA.CredentialProvider.Oidc;

namespace Fenrirex.WDA.CredentialProvider.Oidc;

public partial class App : Application
{
    [System.STAThreadAttribute()]
    [System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "8.0.3.0")]
    public static void Main()
    {
        Fenrirex.WDA.CredentialProvider.Oidc.App app = new Fenrirex.WDA.CredentialProvider.Oidc.App();
        app.Run(new MainWindow());
    }
}
