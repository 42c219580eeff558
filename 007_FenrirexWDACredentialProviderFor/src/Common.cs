/*
 * Holds process-wide state that the forms share: the log, the service pipe, and two flags that say
 * whether each credential channel answered. The static constructor runs on first use of the class
 * and initialises the Singleton settings and then the log, so Log is ready before any other member
 * runs. InitialiseNamedPipe must be called before anything uses NamedPipe or the flags; it sets
 * the pipe, may start the Windows service, then probes both channels together and stores the
 * results. The remaining members are small helpers for brushes, view refresh, and the Luhn check
 * used by the add-device dialog.
 */
using Fenrirex.Core;
using Fenrirex.WDA.CredentialProvider.Forms.EmbeddedResources;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.ServiceProcess;
using System.Threading.Tasks;
using System.Windows.Data;
using System.Windows.Media;
using System.Windows.Media.Animation;
using WpfAnimatedGif;

namespace Fenrirex.WDA.CredentialProvider.Forms
{
    public static class Common
    {
        #region Static Fields


        /// <summary>
        /// Set by the static constructor through InitialiseLog.
        /// </summary>
        public static Logfile Log;

        #endregion Static Fields

        #region Public Properties

        /// <summary>
        /// Null until InitialiseNamedPipe runs, and the dialog calls it directly, so
        /// InitialiseNamedPipe must run first.
        /// </summary>
        public static ServiceNamedPipe NamedPipe { get; private set; }

        /// <summary>
        /// False until InitialiseNamedPipe finishes probing; both flags stay false if that method
        /// throws before the probe.
        /// </summary>
        public static bool DlaChannelOperational { get; private set; }

        public static bool FidoChannelOperational { get; private set; }

        #endregion Public Properties

        #region Public Constructors

        /// <summary>
        /// Number of attempts CheckDlaOperational makes, one second apart, so a service that never
        /// answers costs about three seconds.
        /// </summary>
        const int ChannelOperationalTimeoutSeconds = 3;

        public static void InitialiseLog()
        {
            // The null check keeps a second call from replacing a log that is already in use.
            if (Log == null) {
                Log = Singleton.Instance().GetLogfile("CredentialProviderForms-{0}", false);
            }
        }
        static Common()
        {
            // Singleton must be initialised with this process type before the log is requested
            // from it.
            ProcessSettings processSettings = new ProcessSettings(ProcessType.CredentialProviderForms);
            Singleton.Initialise(processSettings);
            InitialiseLog();
        }

        #endregion Public Constructors

        #region Public Methods

        /// <summary>
        /// Runs synchronously by blocking on the async helpers with GetResult. Every await inside
        /// them uses ConfigureAwait(false), so their continuations do not need the calling thread.
        /// Any exception, for example from ServiceController when the service does not exist, is
        /// logged and swallowed. That can leave NamedPipe set while the flags keep their previous
        /// values.
        /// </summary>
        public static void InitialiseNamedPipe(ServiceNamedPipe namedPipe = null)
        {
            Log.AddHeader1(nameof(InitialiseNamedPipe));
            try
            {
                if (namedPipe != null)
                {
                    Log.AddText("Forms setting named pipe to value provided.", methodName: nameof(InitialiseNamedPipe));
                    // in testing scenarios you can pass a fake serviceNamedPipe
                    NamedPipe = namedPipe;
                }
                else
                {
                    Log.AddText("Forms creating named pipe.", methodName: nameof(InitialiseNamedPipe));
                    NamedPipe = new ServiceNamedPipe();
                }
                // The service start is skipped under a debugger, so a service started by hand is
                // used as it is, and where Windows' service manager is missing (Mono on Linux, where
                // the agent runs as its start script starts it).
                if (!System.Diagnostics.Debugger.IsAttached && Environment.OSVersion.Platform == PlatformID.Win32NT)
                {
                    // if user does not have admin rights to start service, start will sliently fail
                    // status will remain Stopped, and DetermineServicesAvailable will return false for both channels
                    Log.AddText("Check to ensure windows service is running.", methodName: nameof(InitialiseNamedPipe));
                    ServiceControllerStatus serviceStatus = StartWindowsService("FenrirexWDA").ConfigureAwait(false).GetAwaiter().GetResult();
                    Log.AddText($"Windows Service status: {serviceStatus}", methodName: nameof(InitialiseNamedPipe));
                }
                Log.AddText("Forms determining if windows service is available.", methodName: nameof(InitialiseNamedPipe));
                (bool dlaChannelOperational, bool fidoChannelOperational) = DetermineServicesAvailable().ConfigureAwait(false).GetAwaiter().GetResult();
                DlaChannelOperational = dlaChannelOperational;
                FidoChannelOperational = fidoChannelOperational;
                Log.AddText($"Dla Channel operational: {DlaChannelOperational}, Fido Channel operational: {FidoChannelOperational}", methodName: nameof(InitialiseNamedPipe));

            }
            catch (Exception ex)
            {
                Log.AddText($"Exception initializing named pipe. {ex}", methodName: nameof(InitialiseNamedPipe));
            }

        }
        /// <summary>
        /// The int is packed ARGB: 0xFF336699, read as an unchecked int, gives alpha 255, red 0x33,
        /// green 0x66 and blue 0x99.
        /// </summary>
        public static SolidColorBrush GetSolidBrush(int color)
        {
            return GetSolidBrush(System.Drawing.Color.FromArgb(color));
        }

        public static SolidColorBrush GetSolidBrush(System.Drawing.Color color)
        {
            return new SolidColorBrush(global::System.Windows.Media.Color.FromArgb(color.A, color.R, color.G, color.B));
        }


        /// <summary>
        /// Extension method that re-runs sorting, filtering and grouping on the collection's
        /// default view.
        /// </summary>
        public static void Refresh<T>(this ObservableCollection<T> value)
        {
            System.Windows.Data.CollectionViewSource.GetDefaultView(value).Refresh();
        }

        /// <summary>
        /// Luhn check over the characters from the right. Positions 0, 2, 4 and so on add the
        /// digit; positions 1, 3, 5 and so on add the digit sum of the doubled digit through
        /// GetDouble, so 7 becomes 14 and then 5. For "18", 8 + 2 = 10, which passes. An empty
        /// string sums to 0 and passes, and value must not be null.
        /// </summary>
        public static bool PassesLuhnCheck(string value)
        {
            static int GetDouble(long digit)
            {
                return digit switch
                {
                    0 => 0,
                    1 => 2,
                    2 => 4,
                    3 => 6,
                    4 => 8,
                    5 => 1,
                    6 => 3,
                    7 => 5,
                    8 => 7,
                    9 => 9,
                    _ => 0
                };
            }

            var sum = 0L;
            for (var i = 0; i < value.Length; i += 1)
            {
                // Subtracting '0' turns the characters '0' to '9' into their digit values; the
                // dialog strips spaces before calling.
                var digit = value[value.Length - 1 - i] - '0';
                sum += i % 2 == 0 ? digit : GetDouble(digit);
            }
            return sum % 10 == 0;
        }

        #endregion Public Methods

        #region Private Methods

        /// <summary>
        /// Starts both probes before awaiting either, so their waits overlap and the total time is
        /// about that of the slower one. WhenAny hands back each task as it completes; its result
        /// is read without blocking, matched to its channel, and the task is removed until none
        /// remain.
        /// </summary>
        private static async Task<(bool dlaChannelOperational, bool fidoChannelOperational)> DetermineServicesAvailable()
        {
            Log.AddHeader2(nameof(DetermineServicesAvailable));
            bool dlaChannelOperational = false;
            bool fidoChannelOperational = false;
            List<Task<bool>> tasks = new List<Task<bool>>();
            Log.AddText($"Calling {nameof(CheckDlaOperational)}()", methodName: nameof(DetermineServicesAvailable));
            Task<bool> dlaOperationalTask = CheckDlaOperational();
            Log.AddText($"Calling {nameof(CheckFidoOperational)}()", methodName: nameof(DetermineServicesAvailable));
            Task<bool> getFido2ModeTask = CheckFidoOperational();
            Log.AddText($"Adding Server Tasks to task list", methodName: nameof(DetermineServicesAvailable));
            tasks.Add(dlaOperationalTask);
            tasks.Add(getFido2ModeTask);
            while (tasks.Count > 0)
            {
                Task<bool> finishedTask = await Task.WhenAny(tasks.ToArray()).ConfigureAwait(false);
                if (finishedTask.GetAwaiter().GetResult())
                {
                    if (finishedTask == dlaOperationalTask)
                    {
                        Log.AddText($"Dla channel is operational.", methodName: nameof(DetermineServicesAvailable));
                        dlaChannelOperational = true;
                    }
                    else
                    {
                        Log.AddText($"Fido channel is operational.", methodName: nameof(DetermineServicesAvailable));
                        fidoChannelOperational = true;
                    }
                }
                Log.AddText($"Remove completed task.", methodName: nameof(DetermineServicesAvailable));
                tasks.Remove(finishedTask);
            }
            return (dlaChannelOperational, fidoChannelOperational);
        }

        /// <summary>
        /// Returns false at once when the credential provider is not registered; if that registry
        /// check throws, the error is logged and polling goes ahead. Otherwise it asks
        /// ServiceOperational up to ChannelOperationalTimeoutSeconds times. A result of 1 means
        /// operational; any other value waits one second and retries. An exception in an attempt is
        /// logged, and the next attempt starts without waiting.
        /// </summary>
        private static async Task<bool> CheckDlaOperational()
        {
            Log.AddHeader2(nameof(CheckDlaOperational));
            try
            {
                if (!Fenrirex.WDA.Common.IsCredentialProviderRegistered(Fenrirex.WDA.Common.FenrirexCredentialProviderRegistryKeyName))
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                Log.AddText($"{nameof(CheckDlaOperational)} got exception: " + ex.Message, methodName: nameof(CheckDlaOperational));
            }
            for (int i = 0;i < ChannelOperationalTimeoutSeconds; i++)
            {
                try
                {
                    Log.AddText($"Attempt {i}.", methodName: nameof(CheckDlaOperational));
                    int result = Common.NamedPipe.ServiceOperational();
                    Log.AddText($"{nameof(Common.NamedPipe.ServiceOperational)} got result: {result}",methodName:nameof(CheckDlaOperational));
                    if (result == 1)
                    { // UI is disabled at this point, let the CPU context switch...
                        await Task.Delay(1).ConfigureAwait(false);
                        return true;
                    }
                    else
                    {
                        await Task.Delay(1 * 1000).ConfigureAwait(false);
                    }
                }
                catch(Exception ex)
                {
                    Log.AddText($"{nameof(CheckDlaOperational)} got exception: " + ex.Message, methodName: nameof(CheckDlaOperational));
                }
            }
            Log.AddText($"Returning false.", methodName: nameof(CheckDlaOperational));
            return false;
        }

        /// <summary>
        /// Makes a single attempt with no retry. It returns false when the provider is not
        /// registered, when the pipe client reports not connected, or when any step throws; the
        /// using block disposes the client either way.
        /// </summary>
        private static async Task<bool> CheckFidoOperational()
        {
            Log.AddHeader2(nameof(CheckFidoOperational));
            try
            {
                if (!Fenrirex.WDA.Common.IsCredentialProviderRegistered(Fenrirex.WDA.Common.FidoCredentialProviderRegistryKeyName))
                {
                    return false;
                }

                using (var channel = Fenrirex.WDA.Common.GetFido2NamedPipeClient())
                {
                    bool isConnected = channel.Proxy.IsConnected();
                    Log.AddText($"Forms got result: {isConnected}", methodName: nameof(CheckFidoOperational));
                    if (isConnected == true)
                    {
                        await Task.Delay(1).ConfigureAwait(false);
                        return true;
                    }
                    else
                    {
                        await Task.Delay(0).ConfigureAwait(false);
                    }
                }
            }
            catch (Exception ex)
            {
                Log.AddText($"{nameof(CheckFidoOperational)} got exception: " + ex.Message, methodName: nameof(CheckFidoOperational));
            }

            return false;
        }

        /// <summary>
        /// Starts the service only when it is Stopped, then waits one second before reading the
        /// status; any other state is returned without action. ServiceController throws for an
        /// unknown service name, and that exception reaches the catch in InitialiseNamedPipe.
        /// </summary>
        private static async Task<ServiceControllerStatus> StartWindowsService(string name)
        {
            Log.AddHeader2(nameof(StartWindowsService));
            ServiceController sc = new ServiceController(name);
            Log.AddText($"Service status: {sc.Status}", methodName: nameof(StartWindowsService));
            if (sc.Status == ServiceControllerStatus.Stopped)
            {
                Log.AddText($"Service is stopped, attempting to start service.", methodName: nameof(StartWindowsService));
                sc.Start();
                await Task.Delay(1 * 1000).ConfigureAwait(false);
                Log.AddText($"Service status is now: {sc.Status}", methodName: nameof(StartWindowsService));
            }
            return sc.Status;
        }




        #endregion Private Methods
    }
}
