/*
 * Hooks process-wide handlers at startup so that unhandled exceptions from the UI dispatcher, from
 * other threads and from unobserved tasks are written to the shared log.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;

namespace Fenrirex.WDA.CredentialProvider.Forms
{
    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public partial class App : Application
    {
        protected override void OnStartup(StartupEventArgs e)
        {
            base.OnStartup(e);
            SetupExceptionHandling();
        }

        private void SetupExceptionHandling()
        {
            // Catch exceptions from all threads in the AppDomain
            AppDomain.CurrentDomain.UnhandledException += (s, e) =>
            {
                // This event only reports the exception; the process still ends afterwards.
                LogUnhandledException((Exception)e.ExceptionObject, "AppDomain.CurrentDomain.UnhandledException");
            };

            // Catch exceptions from the main UI dispatcher thread
            DispatcherUnhandledException += (s, e) =>
            {
                LogUnhandledException(e.Exception, "Application.Current.DispatcherUnhandledException");
                // Marking the exception handled keeps the application running after a UI-thread
                // exception.
                e.Handled = true;
            };
            // Catch exceptions from all task threads
            TaskScheduler.UnobservedTaskException += (s, e) =>
            {
                LogUnhandledException(e.Exception, "TaskScheduler.UnobservedTaskException");
                // SetObserved stops the unobserved exception from being escalated.
                e.SetObserved();
            };
        }

        private void LogUnhandledException(Exception exception, string source)
        {
            try
            {
                // Errors from logging itself are swallowed so these handlers never throw.
                Common.Log.AddText($"An unhandled exception occurred. {exception}", methodName: nameof(LogUnhandledException));
            }
            catch
            {
            }
        }
    }
}
