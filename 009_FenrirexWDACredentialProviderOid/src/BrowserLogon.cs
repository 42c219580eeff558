/*
 * Hosts a WPF application on its own STA thread and runs the login dialog from outside WPF. Load
 * starts the application and returns once Application.Current exists. Authenticate copies its
 * inputs into BrowserState, runs ShowMainDialog on a fresh STA thread and returns whatever login
 * result the dialog left in BrowserState. ShutDown ends the application, which lets the
 * StartApplication task finish.
 */
using System;
using System.Windows;
using System.Threading;
using System.Threading.Tasks;

using IdentityModel.OidcClient;
using System.Net;
using System.Net.Security;

using Common = Fenrirex.WDA.CredentialProvider.Oidc.Common;
using Fenrirex.WDA.CredentialProvider.Oidc;

namespace Fenrirex.WDA.CredentialProvider.Oidc;
public partial class BrowserLogon
{
    private App? _app;
    private Task? _appTask;

    public BrowserLogon(bool ignoreCertificateErrors)
    {
        // The flag is kept in static BrowserState because the window reads it from there when it
        // builds its browser engine.
        BrowserState.IgnoreCertificateErrors = ignoreCertificateErrors;

        // Set the security protocol to TLS 1.2
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
    }

    public async Task Load()
    {
        // This task is not awaited because it only finishes when the application shuts down, so
        // Load waits just until the application object exists.
        _appTask = Task.Run(() => StartApplication());

        // Wait for the application to be fully initialized before doing anything that needs it
        while (Application.Current == null)
        {
            await Task.Delay(100);
        }
    }

    public async Task<LoginResult> Authenticate(nint owner, string clientId, string username, string authority, string title)
    {
        Common.Log.AddHeader1("Authenticate");
        Common.Log.AddText($"Got clientid: {clientId}, authority: {authority}, title: {title}");

        BrowserState.Owner = owner;
        BrowserState.ClientId = clientId;
        BrowserState.Username = username;
        BrowserState.Authority = authority;
        BrowserState.Title = title;
        // Cleared so a result from an earlier call is never returned; it stays null if the dialog
        // sets nothing.
        BrowserState.LoginResult = null;

        await StartTaskSingleThreadApartment(() => ShowMainDialog());

        return BrowserState.LoginResult!;
    }

    public bool ShutDown()
    {
        Common.Log.AddHeader1("ShutDown");
        _app!.Shutdown();

        return true;
    }

    private async Task StartApplication()
    {
        Common.Log.AddHeader1("StartApplication");

        if (Application.Current != null)
        {
            throw new ApplicationException("Application is already set. Load the MainWindow directly.");
        }

        // Create STA thread for application
        // https://github.com/DotNetBrowser/dotnetbrowser-samples/blob/master/wpf/DotNetBrowser.Wpf3.Kestrel.Example/ExampleApp.cs
        Common.Log.AddText("Creating WPF application on a new STA thread via StartTaskSingleThreadApartment.");
        await StartTaskSingleThreadApartment(() => CreateApplication());

        Common.Log.AddText("StartAppliction completed.");
    }

    private bool CreateApplication()
    {
        Common.Log.AddHeader2("CreateApplication");

        _app = new App();
        // Run blocks this STA thread for the application's lifetime, so the task completes only
        // after Shutdown.
        _app.Run();

        return true;
    }

    private static Task<T> StartTaskSingleThreadApartment<T>(Func<T> func)
    {
        Common.Log.AddHeader2("StartTaskSingleThreadApartment");

        var tcs = new TaskCompletionSource<T>();
        // The task completes with func's return value or with its exception. The apartment state
        // is set before Start because WPF objects need an STA thread.
        var t = new Thread(() => { try { tcs.SetResult(func()); } catch (Exception ex) { tcs.SetException(ex); } });
        t.SetApartmentState(ApartmentState.STA);
        t.Start();
        return tcs.Task;
    }
}
