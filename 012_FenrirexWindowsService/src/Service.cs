/*
 * Runs as a Windows service that registers its event log sources, opens a text log, and then hands
 * the slow start-up work to a background thread so that OnStart returns quickly. That thread opens
 * three named pipe hosts, all served by one handler object, and then starts a timer. Each timer
 * tick checks the directory, reloads global settings and licences, aligns IIS and registry
 * settings with the licensed products, and then runs jobs that are due by times kept in instance
 * fields. Only the server that sorts first in the servers group runs usage reporting, licence
 * updates, code clean-up and remediation.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.DirectoryServices;
using System.IO;
using System.Linq;
using System.Security.Principal;
using System.ServiceProcess;
using System.Threading;
using System.Xml;
using ServiceWire.NamedPipes;
using Fenrirex;
using Fenrirex.Core;
using Fenrirex.Core.Licensing;
using Fenrirex.ServiceCores;

namespace Fenrirex.WindowsService
{
    /// <summary>
    /// All scheduling state lives in instance fields that the timer callback and its helpers read
    /// and write. Log and ApplicationLog are static, so code outside this instance writes to the
    /// same two places.
    /// </summary>
    public class Service : ServiceBase
    {
        # region Private fields

        // Primary tasks are are time based. They execute the tasks for this server at the specified interval. 
        private readonly System.TimeSpan _primaryFenrirexServerUpdateInterval = System.TimeSpan.FromDays(1);
        /// <summary>
        /// This is the weekly gap between online usage reports. The next report time only moves
        /// forward when at least one product actually reported. A week in which nothing was sent is
        /// therefore retried on the next tick.
        /// </summary>
        private readonly System.TimeSpan _usageReportingUpdateInterval = System.TimeSpan.FromDays(7);
        /// <summary>
        /// After midnight remediation runs, this is added to the current midnight target. It is
        /// also used to step from today's 00:00 to tomorrow's 00:00. With one day, each run lines
        /// up on the next midnight.
        /// </summary>
        private readonly System.TimeSpan _passwordExpiryWorkUpdateUpdateInterval = System.TimeSpan.FromDays(1);
        /// <summary>
        /// This is the weekly gap between cloud licence file checks. Like usage reporting, the due
        /// time moves forward only when some product's licence was really updated from the cloud.
        /// </summary>
        private readonly System.TimeSpan _licenceFileUpdateInterval = System.TimeSpan.FromDays(7);
        /// <summary>
        /// This is the daily gap for expiry logging and local usage counting. Both run on every
        /// server that passes the directory checks, not only on the primary.
        /// </summary>
        private readonly System.TimeSpan _licenceUsageCountUpdateInterval = System.TimeSpan.FromDays(1);

        // This is the name of the logfile.
        private const string LogfileName = "FenrirexWindowsService-{0}.log";
        // The names Core's clients call (Singleton.GetWindowsService*Channel); one that starts
        // with / is a socket path on Linux, whose folder must exist.
        private const string NamedPipeBase = "/Fenrirex/Service";

        /// <summary>
        /// The timer calls ServiceBackgroundCallback on a thread-pool thread. It is created at the
        /// end of ServiceInitialisation. OnStop disposes it and sets it to null.
        /// </summary>
        private System.Threading.Timer _timer;
        /// <summary>
        /// This flag is set for the whole body of a tick and cleared before each return in the
        /// callback. A tick that lasts longer than the interval therefore makes the next tick skip,
        /// rather than both running at once.
        /// </summary>
        private bool _timerEventRunning = false;
        /// <summary>
        /// It defaults to DateTime.MinValue, so the first tick always passes the recent-start check
        /// in the callback.
        /// </summary>
        private System.DateTime _timerLastStarted;
        /// <summary>
        /// This value is both the timer period and the window used in the recent-start check.
        /// Changing it changes how often every scheduled task is looked at.
        /// </summary>
        private System.TimeSpan _timerInterval = System.TimeSpan.FromMinutes(15);
        /// <summary>
        /// MinValue makes the first tick decide primary status at once. After each decision the due
        /// time moves to one day after that tick's time, even if the decision failed.
        /// </summary>
        private System.DateTime _nextPrimaryFenrirexServerUpdate = DateTime.MinValue;
        /// <summary>
        /// It starts at MinValue, so a primary server tries to report usage on its first tick as
        /// primary.
        /// </summary>
        private System.DateTime _nextUsageReportingUpdate = DateTime.MinValue;
        /// <summary>
        /// It starts one day in the past and, in almost every case, not on a midnight. The first
        /// midnight-remediation call therefore only works out the next 00:00 and does no
        /// remediation work.
        /// </summary>
        private System.DateTime _nextMidnightRemediationWorkUpdate = DateTime.Now.AddDays(Convert.ToDouble(-1));
        /// <summary>
        /// It starts at MinValue, so a primary server checks for licence file updates on its first
        /// tick as primary.
        /// </summary>
        private System.DateTime _nextLicenceFileUpdate = DateTime.MinValue;
        /// <summary>
        /// This field also marks the first tick. While it still holds MinValue, the callback skips
        /// reloading the licence manager. Once the first usage pass sets it, every later tick
        /// reloads.
        /// </summary>
        private System.DateTime _nextLicenceUsageCountUpdate = DateTime.MinValue;
        /// <summary>
        /// It is set to ten minutes ahead at start-up. Every tick that loads global settings then
        /// overwrites it with PsmScheduleStart. The stored setting is therefore what schedules
        /// shared, breached and blank password work.
        /// </summary>
        private System.DateTime _nextRemediationCheck = DateTime.MinValue;
        /// <summary>
        /// This guard is set around a shared, breached and blank password pass. It is cleared when
        /// the pass completes and also in that method's outer catch.
        /// </summary>
        private bool _passwordRemediationRunning = false;
        /// <summary>
        /// This guard is set while midnight remediation runs. Each product step inside catches its
        /// own errors, so the guard is cleared after both steps.
        /// </summary>
        private bool _midnightRemediationRunning = false;
        /// <summary>
        /// This caches the result of IsPrimaryFenrirexServer and is refreshed at most once a day.
        /// It is false until the first check and becomes false again whenever a check fails.
        /// </summary>
        private bool _isPrimaryFenrirexServer;
        /// <summary>
        /// It is filled in OnStart from the assembly name and reused in the stop message. It
        /// becomes "Version Unknown" when the name cannot be split as expected.
        /// </summary>
        private string _assemblyVersion;
        /// <summary>
        /// It stays null until ServiceInitialisation builds it. OnStop checks it for null because
        /// start-up may never have reached that point.
        /// </summary>
        private List<NpHost> _hosts;

        // Static property Log is a Logfile that is
        // available anywhere in the application
        public static Logfile Log;

        // Static property ApplicationLog is the application EventLog
        // available anywhere in the application
        public static EventLog ApplicationLog;

        #endregion

        #region Public constructors

        /// <summary>
        /// This runs before OnStart. A failure while registering sources here is therefore not
        /// covered by the try blocks in OnStart.
        /// </summary>
        public Service()
        {
            // The same constant is the service name and the event source for the service's own
            // entries.
            ServiceName = Fenrirex.Core.EventLogs.FenrirexServerService;
            CanStop = true;
            CanPauseAndContinue = false;
            // With AutoLog off, ServiceBase writes no automatic start or stop entries. OnStart and
            // OnStop write their own entries instead.
            AutoLog = false;

            // Service event logs must be listed in Application log
            System.Diagnostics.EventLog eventLog = this.EventLog;
            ((ISupportInitialize)eventLog).BeginInit();

            // Each of these creates an event source key in the registry in the application log
            if (!Fenrirex.EventLog.SourceExists(Fenrirex.Core.EventLogs.FenrirexServerService))
            {
                // Each block registers one source name against the Application log only when that
                // source is not already present. Later starts therefore skip the registration.
                Fenrirex.EventLog.CreateEventSource(Fenrirex.Core.EventLogs.FenrirexServerService, "Application");
            }

            // Included for backward compatibility.
            if (!Fenrirex.EventLog.SourceExists(Fenrirex.Core.EventLogs.FenrirexAD))
            {
                Fenrirex.EventLog.CreateEventSource(Fenrirex.Core.EventLogs.FenrirexAD, "Application");
            }

            if (!Fenrirex.EventLog.SourceExists(Fenrirex.Core.EventLogs.FenrirexCore))
            {
                Fenrirex.EventLog.CreateEventSource(Fenrirex.Core.EventLogs.FenrirexCore, "Application");
            }

            if (!Fenrirex.EventLog.SourceExists(Fenrirex.Core.EventLogs.FenrirexMMC))
            {
                Fenrirex.EventLog.CreateEventSource(Fenrirex.Core.EventLogs.FenrirexMMC, "Application");
            }

            if (!Fenrirex.EventLog.SourceExists(Fenrirex.Core.EventLogs.FenrirexSSP))
            {
                Fenrirex.EventLog.CreateEventSource(Fenrirex.Core.EventLogs.FenrirexSSP, "Application");
            }

            if (!Fenrirex.EventLog.SourceExists(Fenrirex.Core.EventLogs.FenrirexWebServiceAPI))
            {
                Fenrirex.EventLog.CreateEventSource(Fenrirex.Core.EventLogs.FenrirexWebServiceAPI, "Application");
            }

            if (!Fenrirex.EventLog.SourceExists(Fenrirex.Core.EventLogs.FenrirexWMP))
            {
                Fenrirex.EventLog.CreateEventSource(Fenrirex.Core.EventLogs.FenrirexWMP, "Application");
            }

            if (!Fenrirex.EventLog.SourceExists(Fenrirex.Core.EventLogs.FenrirexRADIUS))
            {
                Fenrirex.EventLog.CreateEventSource(Fenrirex.Core.EventLogs.FenrirexRADIUS, "Application");
            }

            if (!Fenrirex.EventLog.SourceExists(Fenrirex.Core.EventLogs.FenrirexCredentialProvider))
            {
                Fenrirex.EventLog.CreateEventSource(Fenrirex.Core.EventLogs.FenrirexCredentialProvider, "Application");
            }

            ((ISupportInitialize)eventLog).EndInit();

            // The service will log itself in the application log
            this.EventLog.Source = Fenrirex.Core.EventLogs.FenrirexServerService;
            // Source and Log are set after EndInit. ApplicationLog is built below only once both
            // are set, so it is made from a log that already names this service.
            this.EventLog.Log = "Application";

            // Static property ApplicationLog is the application EventLog
            ApplicationLog = new EventLog(this.EventLog);
        }

        #endregion

        #region Events/Handlers

        /// <summary>
        /// Entry point for a service.
        /// </summary>
        /// <param name="args">Arguments specified by Service Control Manager.</param>
        protected override void OnStart(string[] args)
        {
            // The static text log is opened first because every later step writes to it. A failure
            // here is reported only through the service's event log.
            try { InitialiseLog(); }

            catch (Exception ex)
            { this.EventLog.WriteEntry("Log file could not be created. " + ex.Message, EventLogEntryType.Error, 4012); }

            // Setting the calendar, starting the base class and writing the start entries share
            // one try block. If any of them fails, an error entry is written and start-up still
            // goes on to launch the background worker.
            try
            {
                Log.AddHeader1("OnStart");
                Log.AddText("Calling SetGregorianCalendar");
                Calendar.SetGregorianCalendar(Log);

                base.OnStart(args);

                // This extracts the version of the current assembly.
                try
                {
                    // FullName has the form "Name, Version=a.b.c.d, Culture=…, PublicKeyToken=…",
                    // so the second comma-separated part is the version pair.
                    _assemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().FullName;
                    _assemblyVersion = _assemblyVersion.Split(',')[1].Trim();
                    // Taking the text after '=' leaves "a.b.c.d". A name with fewer parts makes an
                    // index throw, and the catch sets the fallback text.
                    _assemblyVersion = _assemblyVersion.Split('=')[1].Trim();
                }
                catch (Exception) { _assemblyVersion = "Version Unknown"; }

                // Inform that the service started successfully.
                ApplicationLog.WriteEntry(ServiceName + " version " + _assemblyVersion + " was started successfully on server " + Fenrirex.Core.ActiveDirectoryTools.GetComputerFQDN() + ".", EventLogEntryType.Information, 1940, new EventData() { { "Version", _assemblyVersion } });
                // The FQDN is looked up a second time for the text log line, separately from the
                // event entry above.
                Log.AddText(ServiceName + " version " + _assemblyVersion + " was started successfully on server " + Fenrirex.Core.ActiveDirectoryTools.GetComputerFQDN() + ".");

            }
            catch (Exception ex)
            {
                this.EventLog.WriteEntry("An error occurred starting the service: " + ex.Message, EventLogEntryType.Error, 4004);
                Log.AddText(string.Format("Error starting windows service: {0}", ex));
            }

            // Perform the services initialisation work on a background worker thread.
            // Every thing we are doing here can fail for all kinds of reasons.
            // By doing it on a seperate thread, the main Service thread can return
            // because we don't want the service to fail just because we can't
            // reach a DC, or our named pipe cannot be created. Service initialisation
            // must not rely on the objects we created in the background thread.
            try
            {
                // The worker runs ServiceInitialisation on a thread-pool thread and OnStart does
                // not wait for it. When the service reports itself started, the pipes and the
                // timer may not exist yet.
                Log.AddText("Starting the Service Initialisation worker thread.");
                // initialise the background worker
                BackgroundWorker worker = new BackgroundWorker();
                worker.DoWork += new DoWorkEventHandler(ServiceInitialisation);
                // The service's event log is handed over as the worker's argument.
                // ServiceInitialisation itself writes through this.EventLog.
                worker.RunWorkerAsync(this.EventLog);
                Log.AddText("Background Service Initialisation thread started.");
            }
            catch (Exception ex)
            {
                this.EventLog.WriteEntry("An error occurred starting the service initialisation thread. " + ex.Message, EventLogEntryType.Error, 4002);
                Log.AddText(string.Format("Error starting background worker thread. {0}", ex));
            }

            Log.AddLineBlank();
        }

        /// <summary>
        /// Stops the service if the service is in running state.
        /// Indicates whether the entry was processed by the service
        /// before terminating.
        /// </summary>
        protected override void OnStop()
        {
            // The timer is disposed before the hosts are closed, so no new tick is scheduled while
            // the pipes are shut down. Disposing the timer does not wait for a tick that is
            // already running.
            base.OnStop();

            Log.AddHeader1("OnStop");

            try
            {
                Log.AddText("Stopping background timer.");
                // The timer is null when start-up never reached the point of creating it, or when
                // a previous stop already cleared it.
                if (_timer != null)
                {
                    _timer.Dispose();
                    _timer = null;
                }
            }
            catch (Exception ex)
            {
                this.EventLog.WriteEntry("Error disposing service timer. " + ex.Message, EventLogEntryType.Error, 4005);
                Log.AddText(string.Format("Error stopping background timer. {0}", ex));
            }

            try
            {
                Log.AddText("Closing host.");
                if (_hosts != null)
                {
                    // The hosts are closed in list order. If one throws, ForEach stops and the
                    // rest stay open; the catch below logs the error.
                    _hosts.ForEach(host => host.Close());
                }
                Log.AddText("Named pipe host was closed.");
            }
            catch (Exception ex)
            {
                this.EventLog.WriteEntry("Error closing service host. " + ex.Message, EventLogEntryType.Error, 4006);
                Log.AddText(string.Format("Error closing host. {0}", ex));
            }

            // This entry is written even when the steps above logged errors.
            this.EventLog.WriteEntry(ServiceName + " version " + _assemblyVersion + " was stopped successfully.", EventLogEntryType.Information, 1941);
            Log.AddText(ServiceName + " version " + _assemblyVersion + " was stopped successfully.");
            Log.AddLineBlank();
        }

        #endregion

        #region Named pipe setup

        /// <summary>
        /// Performs initialisation work required for the service to function.
        /// This method is called in a background worker thread so that a failure
        /// to successfully execute the initialisation and return, will not cause a 
        /// failure to the Windows service.
        /// </summary>
        /// <param name="sender">Object that that fired the event.</param>
        /// <param name="e">The arguments containing extra data.</param>
        private void ServiceInitialisation(object sender, DoWorkEventArgs e)
        {
            // Each step has its own try block, so a failure is logged and the next step still
            // runs. The timer is started at the end whatever happened with the pipes.
            Log.AddHeader2("ServiceInitialisation");

            try
            {
                Log.AddText("Configuring named pipe host.");
                // This makes sure the folder for the pipe names exists before any host uses them.
                // CreateDirectory does nothing when the folder is already there.
                Directory.CreateDirectory(NamedPipeBase);
                // One handler object is registered for all three channel interfaces. Any state it
                // keeps is therefore shared by licence, authentication and CMS events calls.
                Fenrirex.WindowsService.Host host = new Fenrirex.WindowsService.Host();
                // The list order matters, because indexes 0, 1 and 2 below attach each interface
                // to the host whose name matches it.
                _hosts = new List<NpHost> { new NpHost(NamedPipeBase + "/LicenceChannel"), new NpHost(NamedPipeBase + "/AuthenticationChannel"), new NpHost(NamedPipeBase + "/CmsEventsChannel") };
                _hosts[0].AddService<Fenrirex.Core.IWindowsServiceLicenceChannel>(host);
                _hosts[1].AddService<Fenrirex.Core.IWindowsServiceAuthenticationChannel>(host);
                _hosts[2].AddService<Fenrirex.Core.IWindowsServiceCmsEventsChannel>(host);
                Log.AddText("Named pipe host configured successfully.");
            }
            catch (Exception ex)
            {
                this.EventLog.WriteEntry("An error occurred creating the named pipe host: " + ex.Message, EventLogEntryType.Error, 4000);
                Log.AddText(string.Format("Error configuring named pipe host: {0}", ex));
            }

            try
            {
                Log.AddText("Opening named pipe host.");
                // If the previous block failed before _hosts was assigned, this line throws and is
                // reported as an open failure. A host that throws on Open stops the hosts after it
                // from opening.
                _hosts.ForEach(host => host.Open());
                this.EventLog.WriteEntry("The named pipe host is now available.", EventLogEntryType.Information, 1942);
                Log.AddText("Named pipe host opened.");
            }
            catch (Exception ex)
            {
                this.EventLog.WriteEntry("An error occurred opening the named pipes host. " + ex.Message, EventLogEntryType.Error, 4003);
                Log.AddText(string.Format("Error opening pipe host. {0}", ex));
            }

            // This is only a start-up value. The first tick that loads global settings replaces it
            // with PsmScheduleStart.
            _nextRemediationCheck = DateTime.Now.AddMinutes(10);
            Log.AddText("Skipping Remediation Check on service startup");

            // The first tick comes 10 seconds after this point and later ticks every
            // _timerInterval. The timer is created even if the pipes failed, so scheduled work
            // does not depend on them.
            _timer = new System.Threading.Timer(new TimerCallback(ServiceBackgroundCallback), null, TimeSpan.FromSeconds(10), _timerInterval);
            Log.AddText("New timer created.");

            Log.AddText("Service Initialisation Complete.");
            Log.AddLineBlank();
        }

        #endregion

        #region Timer methods

        /// <summary>
        /// This method is called on a background thread by the timer.
        /// </summary>
        /// <param name="state">An object containing state information for this timer callback</param>
        private void ServiceBackgroundCallback(object state)
        {
            Log.AddHeader2("ServiceBackgroundCallback");

            // If another tick is still inside the body (the flag is set below), this tick returns
            // at once and does no work.
            if (_timerEventRunning)
            {
                Log.AddText("Another scheduled task is already running. Skipping this instance.");
                Log.AddLineBlank();
                return;
            }

            // If a task is completing faster that the next interval, the event will be fired before the completion of 
            // the last instance. If a scheduled task is running in the last 10 seconds to the interval, return.
            Log.AddText("_timerLastStarted: " + _timerLastStarted.ToShortDateString() + " " + _timerLastStarted.ToLongTimeString());
            // With a 15-minute interval and a last start at 10:00:00, the cutoff is 10:14:50. A
            // tick at 10:14:45 is skipped, while one at 10:14:55 runs. The ten seconds let a
            // slightly early tick through.
            if (_timerLastStarted.Add(_timerInterval).AddSeconds(-10) > DateTime.Now)
            {
                Log.AddText(string.Format("A previous scheduled task has already started within the last {0}. Skipping this instance.", _timerInterval));
                Log.AddLineBlank();
                return;
            }

            // The flag and the start time are set together. Every return below clears the flag,
            // and the start time is used for the completion message.
            _timerEventRunning = true;
            _timerLastStarted = DateTime.Now;
            Log.AddText("Scheduled tasks stated.");

            // The event log is fetched once per tick and passed to each helper below.
            EventLog eventLog = Common.GetApplicationLog(Log);

            GlobalSettings globalSettings = null;
            // One time snapshot is taken for the whole tick. Every due check compares against the
            // same instant, and new due times are built from it.
            DateTime rightNow = DateTime.Now;

            // Check if the domain controller manager is online
            DomainControllerManager manager = Fenrirex.Core.Singleton.Instance().GetDomainControllerManager();
            Log.AddText(string.Format("Domain Controller Manager Online: {0}", manager.Online));

            // If the domain controller manager is offline, it is reset. The tick carries on either
            // way, and later directory calls report their own failures.
            if (!manager.Online)
            {
                Log.AddText("Calling Reset()");
                manager.Reset();
            }

            // Check that Active Directory has been configured before any tasks can be performed
            try
            {
                Log.AddText("Checking provider has been configured.");
                // Until the directory is configured, each tick ends here, with no licence, IIS,
                // RADIUS or remediation work done.
                if (!Fenrirex.Core.Singleton.Instance().Connection.DirectoryConfigured())
                {
                    eventLog.WriteEntry("Scheduled service tasks are suspended until the Directory Configuration Wizard has been completed.", EventLogEntryType.Information, 1954);
                    Log.AddText("Scheduled service tasks are suspended until the Directory Configuration Wizard has been completed.");
                    Log.AddLineBlank();
                    _timerEventRunning = false;
                    return;
                }
            }
            catch (Exception ex)
            {
                eventLog.WriteEntry("An error occurred checking the directory status: " + ex.Message, EventLogEntryType.Error, 4021);
                Log.AddText(string.Format("An error occurred checking the directory status: {0}", ex));
                Log.AddLineBlank();
                _timerEventRunning = false;
                return;
            }

            // Obtain global settings. If we cant get them, cease processing.
            try
            {
                Log.AddText("Getting a non-cached copy of global settings.");
                // A non-cached copy is used so that settings saved by other tools show up on this
                // tick. A null result is thrown as an error so that it ends the tick through the
                // catch.
                globalSettings = Fenrirex.Core.Singleton.Instance().GetGlobalSettingsNoCache();

                if (globalSettings == null)
                {
                    throw new ApplicationException("Global settings were not returned.");
                }

                Log.AddText("Global settings loaded.");

                // Updates our next scheduled condition check. This means that if conditions have been changed
                // in Authenticatin Configuration, the change will greatly reduce the time to the next check.
                _nextRemediationCheck = globalSettings.PsmScheduleStart;
                Log.AddText("Next Password Remediation Check check set to " + _nextRemediationCheck.ToString("F"));
            }
            catch (Exception ex)
            {
                eventLog.WriteEntry("Scheduled service tasks cannot run at this time. An error occurred loading global settings: " + ex.Message, EventLogEntryType.Error, 4007);
                Log.AddText(string.Format("Scheduled service tasks cannot run at this time. Error getting global settings: {0}", ex));
                Log.AddLineBlank();
                _timerEventRunning = false;
                return;
            }

            Log.AddText("Calling GetLicenceManager()");
            Fenrirex.Core.Licensing.LicenceManager licenceManager = Fenrirex.Core.Singleton.Instance().GetLicenceManager();
            // On the first tick the manager is used as returned. From the second tick on, it is
            // reloaded with the fresh settings, so licence changes are picked up without a
            // restart.
            if (_nextLicenceUsageCountUpdate == DateTime.MinValue)
            {
                Log.AddText("Skipping Licence Manager reload");
            }
            else
            {
                Log.AddText("Reloading Licence Manager");
                licenceManager.Load(globalSettings);

                if (licenceManager.HasLicence(LicenceProducts.AuthenticationServer))
                {
                    Log.AddText(string.Format("LastUpdate MFA: {0}", licenceManager.GetLicenceDetails(LicenceProducts.AuthenticationServer).LastUpdate));
                }
                else
                {
                    Log.AddText("LastUpdate MFA: Never - MFA licence not installed.");
                }

                if (licenceManager.HasLicence(LicenceProducts.SecurityManagement))
                {
                    Log.AddText(string.Format("LastUpdate PSM: {0}", licenceManager.GetLicenceDetails(LicenceProducts.SecurityManagement).LastUpdate));
                }
                else
                {
                    // Nothing is reloaded or logged here beyond the last-update lines. Licence
                    // presence is checked again in each helper below.
                    Log.AddText("LastUpdate MFA: Never - PSM licence not installed.");
                }
            }

            Log.AddText("Calling DoSspIisConfigurationWork()");
            // The IIS and RADIUS alignment runs on every server on every tick, before any due-time
            // check. A settings change is applied within one timer interval.
            DoSspIisConfigurationWork(globalSettings, licenceManager, eventLog);

            Log.AddText("Calling DoWmpIisConfigurationWork()");
            DoWmpIisConfigurationWork(globalSettings, licenceManager, eventLog);

            Log.AddText("Calling DoRadiusConfigurationWork()");
            DoRadiusConfigurationWork(globalSettings, licenceManager, eventLog);

            Log.AddText("Next Primary Fenrirex Server Update: " + _nextPrimaryFenrirexServerUpdate.ToString("F"));
            // For example, a decision made at 09:00 is next made on the first tick after 09:00 the
            // following day. The due time moves forward even if the lookup failed, which leaves
            // this server non-primary until then.
            if (_nextPrimaryFenrirexServerUpdate < rightNow)
            {
                Log.AddText("Calling IsPrimaryFenrirexServer()");
                _isPrimaryFenrirexServer = IsPrimaryFenrirexServer(eventLog);
                _nextPrimaryFenrirexServerUpdate = rightNow.Add(_primaryFenrirexServerUpdateInterval);
                Log.AddText("Next Primary Fenrirex Server Update = " + _nextPrimaryFenrirexServerUpdate.ToString("F"));

                if (_isPrimaryFenrirexServer)
                {
                    eventLog.WriteEntry("Primary tasks are being processed on this server as it is the Primary Fenrirex Server.", EventLogEntryType.Information, 1967);
                    Log.AddText("Primary tasks are being processed on this server as it is the Primary Fenrirex Server.");
                }
                else
                {
                    eventLog.WriteEntry("Primary tasks are NOT being processed on this server as it is NOT the Primary Fenrirex Server.", EventLogEntryType.Information, 1968);
                    Log.AddText("Primary tasks are NOT being processed on this server as it is NOT the Primary Fenrirex Server.");
                }
            }

            Log.AddText("Next Licence Usage Count Update: " + _nextLicenceUsageCountUpdate.ToString("F"));
            // Expiry warnings and local usage counts run daily on every server. The due time moves
            // forward whatever each product's result was.
            if (_nextLicenceUsageCountUpdate < rightNow)
            {
                Log.AddText("Calling LogExpiryInfo(Mfa)");
                LogExpiryInfo(LicenceProducts.AuthenticationServer, licenceManager, eventLog);
                Log.AddText("Calling LogExpiryInfo(Psm)");
                LogExpiryInfo(LicenceProducts.SecurityManagement, licenceManager, eventLog);

                Log.AddText("Calling DoLicenceUsageWork(Mfa)");
                DoLicenceUsageWork(LicenceProducts.AuthenticationServer, licenceManager, eventLog, rightNow);
                Log.AddText("Calling DoLicenceUsageWork(Psm)");
                DoLicenceUsageWork(LicenceProducts.SecurityManagement, licenceManager, eventLog, rightNow);
                // This is the first assignment that moves the field away from MinValue. From the
                // next tick on, the licence manager reload above happens.
                _nextLicenceUsageCountUpdate = rightNow.Add(_licenceUsageCountUpdateInterval);
                Log.AddText("Next Licence Usage Count Update = " + _nextLicenceUsageCountUpdate.ToString("F"));
            }

            // These tasks are scheduled to run on a server that is the current primary fenrirex server
            Log.AddText("isPrimaryFenrirexServer: " + _isPrimaryFenrirexServer);
            // Every task from here on runs only on the primary server. Other servers skip all of
            // them, including remediation.
            if (_isPrimaryFenrirexServer) // this means this is the primary server
            {
                Log.AddText("Next Usage Reporting: " + _nextUsageReportingUpdate.ToString("F"));
                if (_nextUsageReportingUpdate < rightNow)
                {
                    Log.AddText("Calling DoOnlineLicenceUsageWork(Mfa)");
                    bool doneMfa = DoOnlineLicenceUsageWork(LicenceProducts.AuthenticationServer, licenceManager, eventLog, rightNow);
                    Log.AddText("Calling DoOnlineLicenceUsageWork(Psm)");
                    bool donePsm = DoOnlineLicenceUsageWork(LicenceProducts.SecurityManagement, licenceManager, eventLog, rightNow);

                    // Record that reporting has been performed if it has been for any licence
                    if (doneMfa || donePsm)
                    {
                        // For example, if MFA is unlicensed and PSM reports, the week still moves
                        // forward. If neither reports, the due time stays in the past and the next
                        // tick tries again.
                        _nextUsageReportingUpdate = rightNow.Add(_usageReportingUpdateInterval);
                        Log.AddText("Next Usage Reporting = " + _nextUsageReportingUpdate.ToString("F"));
                    }
                }
                else
                {
                    Log.AddText("Licence reporting not required yet.");
                }

                Log.AddText("Next Licence File Update: " + _nextLicenceFileUpdate.ToString("F"));
                if (_nextLicenceFileUpdate < rightNow)
                {
                    Log.AddText("Calling DoOnlineLicenceUpdateWork(Mfa)");
                    bool doneMfa = DoOnlineLicenceUpdateWork(LicenceProducts.AuthenticationServer, licenceManager, eventLog, rightNow);
                    Log.AddText("Calling DoOnlineLicenceUpdateWork(Psm)");
                    bool donePsm = DoOnlineLicenceUpdateWork(LicenceProducts.SecurityManagement, licenceManager, eventLog, rightNow);

                    // Record that a licence file update has been done if it was done for any licence
                    if (doneMfa || donePsm)
                    {
                        // The rule is the same as for usage: one successful product update is
                        // enough to move the weekly due time forward.
                        _nextLicenceFileUpdate = rightNow.Add(_licenceFileUpdateInterval);
                        Log.AddText("Next Licence FileUpdate = " + _nextLicenceFileUpdate.ToString("F"));
                    }
                }
                else
                {
                    Log.AddText("Licence update not required yet.");
                }

                Log.AddText("Calling DoOneTimeCodeDatabaseWork()");
                // Expired codes are cleared on every primary tick. This task has no due time of
                // its own.
                DoOneTimeCodeDatabaseWork(eventLog);

                try
                {
                    // A new Remediation is built on each primary tick from the fresh settings and
                    // the current domain controller manager. The same instance is shared by both
                    // remediation calls below.
                    Remediation remediation = new Remediation(globalSettings, Fenrirex.Core.Singleton.Instance().GetDomainControllerManager(), eventLog, Log);

                    // Shared, breached and blank password work needs a PSM licence. Midnight
                    // remediation is called either way and checks each licence itself.
                    if (licenceManager.HasLicence(LicenceProducts.SecurityManagement))
                    {
                        Log.AddText("Calling DoSharedBreachedBlankPasswordRemediationWork()");
                        DoSharedBreachedBlankPasswordRemediationWork(globalSettings, remediation, eventLog, rightNow);
                    }

                    Log.AddText("Calling DoMidnightRemediationWork()");
                    DoMidnightRemediationWork(globalSettings, remediation, licenceManager, eventLog, rightNow);
                }
                catch (Exception ex)
                {
                    eventLog.WriteEntry("An unknown error occurred running scheduled remediation: " + ex.Message, EventLogEntryType.Error, 4025);
                    Log.AddText(string.Format("An unknown error occurred running scheduled remediation: {0}", ex));
                }
            }

            // The flag is cleared at normal completion. The duration is measured from
            // _timerLastStarted, which was set at the start of this tick.
            _timerEventRunning = false;
            Log.AddText(string.Format("Scheduled task completed in {0} seconds.", DateTime.Now.Subtract(_timerLastStarted).TotalSeconds));
            Log.AddLineBlank();
        }

        #endregion

        #region IIS configuration methods

        /// <summary>
        /// This changes the SSP authentication mode to 'Windows' or 'Forms' 
        /// depending on the global setting, so that it is in agreement with 
        /// the installed licence.
        /// </summary>
        /// <param name="globalSettings">The GlobalSettings retrieved from AD.</param>
        /// <param name="manager">The LicenceManager object.</param>
        /// <param name="eventLog">The eventlog.</param>
        public void DoSspIisConfigurationWork(GlobalSettings globalSettings, LicenceManager manager, EventLog eventLog)
        {
            // It runs on every tick, so the SSP files are corrected again whenever they drift away
            // from the global setting.
            Log.AddHeader2("DoSspIisConfigurationWork");

            // If only PSM has been licensed, SSP must be Password
            if (manager.HasLicence(LicenceProducts.SecurityManagement)
                && !manager.HasLicence(LicenceProducts.AuthenticationServer)
                && globalSettings.SspLogonTechnology != PortalLogonTechnologies.Password
                && globalSettings.SspLogonTechnology != PortalLogonTechnologies.Windows)
            {
                // The test passes when PSM is licensed, MFA is not, and the technology is neither
                // Password nor Windows. Off also meets it, so under a PSM-only licence Off is
                // turned into Password before the Off check below.
                Log.AddText("SSP Technology setting is not consistent with installed licence.");
                Log.AddText(string.Format("SspLogonTechnology currently set to: {0}", globalSettings.SspLogonTechnology));
                globalSettings.SspLogonTechnology = PortalLogonTechnologies.Password;
                // The forced value is saved to the settings store straight away. The IIS checks
                // below then see Password and not the earlier value.
                globalSettings.Save();
                Log.AddText("SSP Technology forced to Password");
            }

            Log.AddText(string.Format("SspLogonTechnology: {0}", globalSettings.SspLogonTechnology));

            // Nothing to configure when SSP logon is off
            if (globalSettings.SspLogonTechnology != PortalLogonTechnologies.Off)
            {
                // Attempt to locate the web.config file
                try
                {
                    // The SSP Web.config is expected at wwwroot under the program folder. A
                    // missing file is only logged.
                    string filepath = Path.Combine(Fenrirex.Core.Common.GetProgramFolder(), "wwwroot", "Web.config");

                    if (System.IO.File.Exists(filepath))
                    {
                        Log.AddText("SSP Web.config found: " + filepath);

                        // Load the web.config contents
                        XmlDocument doc = new XmlDocument();
                        doc.Load(filepath);

                        // If the web.config contains a authentication mode node
                        XmlNode node = doc.SelectSingleNode("//system.web/authentication");
                        if (node != null)
                        {
                            // This reads the mode attribute before any decision is made. If the
                            // attribute is missing, the access throws into the catch below and is
                            // reported as an update error.
                            Log.AddText(string.Format("Checking SSP web.config system.web/authentication node value '{0}' for consitency with global settings value '{1}'", node.Attributes["mode"].Value, globalSettings.SspLogonTechnology));

                            // If the value is not the same as the global setting, it needs to be changed
                            if (globalSettings.SspLogonTechnology == PortalLogonTechnologies.Windows && node.Attributes["mode"].Value != "Windows")
                            {
                                // Only Windows against not-Windows matters. Windows sets mode to
                                // Windows, and any other active technology turns Windows into
                                // Forms. A mode that is already non-Windows, such as Forms, is
                                // left as it is.
                                Log.AddText("Changing SSP authentication node value to: Windows");
                                node.Attributes["mode"].Value = "Windows";
                                // Writing Web.config makes ASP.NET restart the application. The
                                // file is therefore saved only in the two branches that change the
                                // value.
                                doc.Save(filepath);
                            }
                            else if (globalSettings.SspLogonTechnology != PortalLogonTechnologies.Windows && node.Attributes["mode"].Value == "Windows")
                            {
                                Log.AddText("Changing SSP authentication node value to: Forms");
                                node.Attributes["mode"].Value = "Forms";
                                doc.Save(filepath);
                            }
                            else
                            {
                                Log.AddText("Retaining SSP authentication node value: " + node.Attributes["mode"].Value);
                            }
                        }
                        else
                        {
                            Log.AddText("Node not found in SSP web.config: system.web/authentication.");
                        }
                    }
                    else
                    {
                        Log.AddText("SSP Web.config not found: " + filepath);
                    }
                }
                catch (Exception ex)
                {
                    eventLog.WriteEntry("Error updating SSP IIS web.config settings. " + ex.Message, EventLogEntryType.Error, 4033);
                    Log.AddText(string.Format("Error updating SSP IIS web.config settings.{0}{1}", System.Environment.NewLine, ex));
                }

                // Attempt to locate the applicationHost.config file
                try
                {
                    // applicationHost.config is IIS's server-wide file. The SSP and WMP methods
                    // each load and save their own copy one after the other, and each touches only
                    // its own location element.
                    string filepath = Environment.SystemDirectory + "\\inetsrv\\Config\\applicationHost.config";

                    if (System.IO.File.Exists(filepath))
                    {
                        Log.AddText("applicationHost.config found: " + filepath);

                        // Load the applicationHost.config contents
                        XmlDocument doc = new XmlDocument();
                        doc.Load(filepath);

                        // Changes to both authentication nodes are collected here, so the file is
                        // written at most once, and only if something changed.
                        bool changesApplied = false;

                        // Anonymous Authentication must be enabled for SSP to function correctly in all modes.
                        XmlNode anonAuthNode = doc.SelectSingleNode("//configuration/location[@path='Fenrirex Authentication Server']/system.webServer/security/authentication/anonymousAuthentication");
                        // Anonymous authentication is only ever switched on here, never off. A
                        // missing node is skipped without a log line.
                        if (anonAuthNode != null && anonAuthNode.Attributes["enabled"].Value == "false")
                        {
                            Log.AddText("Changing SSP nodeAnonymousAuthentication node value to: true");
                            anonAuthNode.Attributes["enabled"].Value = "true";
                            changesApplied = true;
                        }

                        // Windows Authentication is enabled when the SSP authentication mode is 'Windows'
                        XmlNode winAuthNode = doc.SelectSingleNode("//configuration/location[@path='Fenrirex Authentication Server']/system.webServer/security/authentication/windowsAuthentication");
                        if (winAuthNode != null)
                        {
                            Log.AddText(string.Format("Checking applicationHost.config windowsAuthentication node value '{0}' for consitency with global settings value '{1}'", winAuthNode.Attributes["enabled"].Value, globalSettings.SspLogonTechnology));

                            // If the value is not the same as the global setting, it needs to be changed
                            if (globalSettings.SspLogonTechnology == PortalLogonTechnologies.Windows && winAuthNode.Attributes["enabled"].Value == "false")
                            {
                                // For example, Windows with enabled "false" becomes "true", and
                                // Password with enabled "true" becomes "false". Windows with
                                // "true" and non-Windows with "false" stay as they are.
                                Log.AddText("Changing SSP WindowsAuthentication node value to: true");
                                winAuthNode.Attributes["enabled"].Value = "true";
                                changesApplied = true;
                            }
                            else if (globalSettings.SspLogonTechnology != PortalLogonTechnologies.Windows && winAuthNode.Attributes["enabled"].Value == "true")
                            {
                                Log.AddText("Changing SSP WindowsAuthentication node value to: false");
                                winAuthNode.Attributes["enabled"].Value = "false";
                                changesApplied = true;
                            }
                            else
                            {
                                Log.AddText("Retaining SSP WindowsAuthentication node value: " + winAuthNode.Attributes["enabled"].Value);
                            }
                        }
                        else
                        {
                            Log.AddText("Node not found in application.config: //configuration/location[@path='Fenrirex Authentication Server']/system.webServer/security/authentication/windowsAuthentication.");
                        }

                        if (changesApplied)
                        {
                            Log.AddText("Saving Changes to " + filepath);
                            doc.Save(filepath);
                        }
                    }
                    else
                    {
                        Log.AddText("application.config not found: " + filepath);
                    }
                }
                catch (Exception ex)
                {
                    eventLog.WriteEntry("Error updating SSP IIS applicationHost.config settings. " + ex.Message, EventLogEntryType.Error, 4034);
                    Log.AddText(string.Format("Error updating SSP IIS applicationHost.config settings.{0}{1}", System.Environment.NewLine, ex));
                }
            }

            Log.AddLineBlank();
        }

        /// <summary>
        /// This changes the WMP authentication mode to 'Windows' or 'Forms'
        /// depending on the global setting, so that it is in agreement with
        /// the installed licence.
        /// </summary>
        /// <param name="globalSettings">The GlobalSettings retrieved from AD.</param>
        /// <param name="manager">The LicenceManager object.</param>
        /// <param name="eventLog">The eventlog.</param>
        public void DoWmpIisConfigurationWork(GlobalSettings globalSettings, LicenceManager manager, EventLog eventLog)
        {
            // These are the same steps as in the SSP method, applied to WmpLogonTechnology,
            // wwwroot/Admin/Web.config and the location for the Admin application in
            // applicationHost.config.
            Log.AddHeader2("DoWmpIisConfigurationWork");

            // If only PSM has been licensed, WMP must be Password
            if (manager.HasLicence(LicenceProducts.SecurityManagement)
                && !manager.HasLicence(LicenceProducts.AuthenticationServer)
                && globalSettings.WmpLogonTechnology != PortalLogonTechnologies.Password
                && globalSettings.WmpLogonTechnology != PortalLogonTechnologies.Windows)
            {
                Log.AddText("WMP Technology setting is not consistent with installed licence.");
                Log.AddText(string.Format("WmpLogonTechnology currently set to: {0}", globalSettings.WmpLogonTechnology));
                // Like the SSP case, this save happens before the IIS files are read, so both
                // checks below see Password.
                globalSettings.WmpLogonTechnology = PortalLogonTechnologies.Password;
                globalSettings.Save();
                Log.AddText("WMP Technology forced to Password");
            }

            Log.AddText(string.Format("WmpLogonTechnology: {0}", globalSettings.WmpLogonTechnology));

            // Nothing to configure when WMP logon is off
            if (globalSettings.WmpLogonTechnology != PortalLogonTechnologies.Off)
            {
                // Attempt to locate the web.config file
                try
                {
                    // The WMP Web.config sits in the Admin folder below wwwroot.
                    string filepath = Path.Combine(Fenrirex.Core.Common.GetProgramFolder(), "wwwroot", "Admin", "Web.config");

                    if (System.IO.File.Exists(filepath))
                    {
                        Log.AddText("WMP Web.config found: " + filepath);

                        // Load the web.config contents
                        XmlDocument doc = new XmlDocument();
                        doc.Load(filepath);

                        // If the web.config contains a authentication mode node
                        XmlNode node = doc.SelectSingleNode("//system.web/authentication");
                        if (node != null)
                        {
                            Log.AddText(string.Format("Checking WMP web.config system.web/authentication node value '{0}' for consitency with global settings value '{1}'", node.Attributes["mode"].Value, globalSettings.WmpLogonTechnology));

                            // If the value is not the same as the global setting, it needs to be changed
                            if (globalSettings.WmpLogonTechnology == PortalLogonTechnologies.Windows && node.Attributes["mode"].Value != "Windows")
                            {
                                Log.AddText("Changing WMP authentication node value to: Windows");
                                node.Attributes["mode"].Value = "Windows";
                                // Saving only on a real change avoids restarting the ASP.NET
                                // application for the Admin site.
                                doc.Save(filepath);
                            }
                            else if (globalSettings.WmpLogonTechnology != PortalLogonTechnologies.Windows && node.Attributes["mode"].Value == "Windows")
                            {
                                Log.AddText("Changing WMP authentication node value to: Forms");
                                node.Attributes["mode"].Value = "Forms";
                                doc.Save(filepath);
                            }
                            else
                            {
                                Log.AddText("Retaining WMP authentication node value: " + node.Attributes["mode"].Value);
                            }
                        }
                        else
                        {
                            Log.AddText("Node not found in WMP web.config: system.web/authentication.");
                        }
                    }
                    else
                    {
                        Log.AddText("WMP Web.config not found: " + filepath);
                    }
                }
                catch (Exception ex)
                {
                    eventLog.WriteEntry("Error updating WMP IIS web.config settings. " + ex.Message, EventLogEntryType.Error, 4033);
                    Log.AddText(string.Format("Error updating WMP IIS web.config settings.{0}{1}", System.Environment.NewLine, ex));
                }

                // Attempt to locate the applicationHost.config file
                try
                {
                    string filepath = Environment.SystemDirectory + "\\inetsrv\\Config\\applicationHost.config";

                    if (System.IO.File.Exists(filepath))
                    {
                        Log.AddText("applicationHost.config found: " + filepath);

                        // Load the applicationHost.config contents
                        XmlDocument doc = new XmlDocument();
                        doc.Load(filepath);

                        bool changesApplied = false;

                        // Anonymous Authentication must be enabled for WMP to function correctly in all modes.
                        XmlNode anonAuthNode = doc.SelectSingleNode("//configuration/location[@path='Fenrirex Authentication Server/Admin']/system.webServer/security/authentication/anonymousAuthentication");
                        // This location path names the Admin application, so the SSP node in the
                        // same file is not touched.
                        if (anonAuthNode != null && anonAuthNode.Attributes["enabled"].Value == "false")
                        {
                            Log.AddText("Changing WMP nodeAnonymousAuthentication node value to: true");
                            anonAuthNode.Attributes["enabled"].Value = "true";
                            changesApplied = true;
                        }

                        // Windows Authentication is enabled when the WMP authentication mode is 'Windows'
                        XmlNode winAuthNode = doc.SelectSingleNode("//configuration/location[@path='Fenrirex Authentication Server/Admin']/system.webServer/security/authentication/windowsAuthentication");
                        if (winAuthNode != null)
                        {
                            Log.AddText(string.Format("Checking applicationHost.config windowsAuthentication node value '{0}' for consitency with global settings value '{1}'", winAuthNode.Attributes["enabled"].Value, globalSettings.WmpLogonTechnology));

                            // If the value is not the same as the global setting, it needs to be changed
                            if (globalSettings.WmpLogonTechnology == PortalLogonTechnologies.Windows && winAuthNode.Attributes["enabled"].Value == "false")
                            {
                                Log.AddText("Changing WMP WindowsAuthentication node value to: true");
                                winAuthNode.Attributes["enabled"].Value = "true";
                                changesApplied = true;
                            }
                            else if (globalSettings.WmpLogonTechnology != PortalLogonTechnologies.Windows && winAuthNode.Attributes["enabled"].Value == "true")
                            {
                                Log.AddText("Changing WMP WindowsAuthentication node value to: false");
                                winAuthNode.Attributes["enabled"].Value = "false";
                                changesApplied = true;
                            }
                            else
                            {
                                Log.AddText("Retaining WMP WindowsAuthentication node value: " + winAuthNode.Attributes["enabled"].Value);
                            }
                        }
                        else
                        {
                            Log.AddText("Node not found in application.config: //configuration/location[@path='Fenrirex Authentication Server']/system.webServer/security/authentication/windowsAuthentication.");
                        }

                        if (changesApplied)
                        {
                            Log.AddText("Saving Changes to " + filepath);
                            // This file is loaded fresh here, after the SSP method may already
                            // have saved its own changes to it.
                            doc.Save(filepath);
                        }
                    }
                    else
                    {
                        Log.AddText("application.config not found: " + filepath);
                    }
                }
                catch (Exception ex)
                {
                    eventLog.WriteEntry("Error updating WMP IIS applicationHost.config settings. " + ex.Message, EventLogEntryType.Error, 4034);
                    Log.AddText(string.Format("Error updating WMP IIS applicationHost.config settings.{0}{1}", System.Environment.NewLine, ex));
                }
            }

            Log.AddLineBlank();
        }

        #endregion

        #region RADIUS configuration settings

        /// <summary>
        /// This saves the RADIUS interop timeout and reply message settings in the registry.
        /// </summary>
        /// <param name="globalSettings">The GlobalSettings retrieved from AD.</param>
        /// <param name="manager">The LicenceManager object.</param>
        /// <param name="eventLog">The eventlog.</param>
        public void DoRadiusConfigurationWork(GlobalSettings globalSettings, LicenceManager manager, EventLog eventLog)
        {
            Log.AddHeader2("DoRadiusConfigurationWork");

            // The registry is written only when MFA is licensed. Without that licence, whatever
            // values are already there stay unchanged.
            if (manager.HasLicence(LicenceProducts.AuthenticationServer))
            {
                Registry registry = new Registry();

                // Each of the three values is written in its own try block, so a failure on one is
                // logged and the other writes still happen.
                try
                {
                    Log.AddText(string.Format("Setting RadiusInteropTimeout in registry = {0}", globalSettings.RadiusAccessChallengeTimout.TotalSeconds));
                    // The cast truncates the seconds: a timeout of 90.7 seconds is stored as 90.
                    registry.SetValue("RadiusInteropTimeout", (int)globalSettings.RadiusAccessChallengeTimout.TotalSeconds);
                }
                catch (Exception ex)
                {
                    eventLog.WriteEntry("Error setting RadiusInteropTimeout in registry. " + ex.Message, EventLogEntryType.Error, 4020);
                    Log.AddText(string.Format("Error setting RadiusInteropTimeout in registry: {0}{1}", System.Environment.NewLine, ex));
                }

                try
                {
                    Log.AddText(string.Format("Setting RadiusExtensionsEnabled in registry = {0}", globalSettings.RadiusExtensionsEnabled));
                    // The boolean is stored as 1 or 0.
                    registry.SetValue("RadiusExtensionsEnabled", globalSettings.RadiusExtensionsEnabled == true ? 1 : 0);
                }
                catch (Exception ex)
                {
                    eventLog.WriteEntry("Error setting RadiusExtensionsEnabled in registry. " + ex.Message, EventLogEntryType.Error, 4029);
                    Log.AddText(string.Format("Error setting RadiusExtensionsEnabled in registry: {0}{1}", System.Environment.NewLine, ex));
                }

                try
                {
                    // A null or empty message is skipped. Any value already in the registry is
                    // left in place rather than cleared.
                    if (string.IsNullOrEmpty(globalSettings.RadiusAccessChallengeReplyMessage))
                    {
                        Log.AddText(string.Format("Skipping setting RadiusAccessChallengeReplyMessage in the registry as there is no value to set."));
                    }
                    else
                    {
                        Log.AddText("Setting RadiusAccessChallengeReplyMessage in registry = " + globalSettings.RadiusAccessChallengeReplyMessage);
                        registry.SetValue("RadiusAccessChallengeReplyMessage", globalSettings.RadiusAccessChallengeReplyMessage);
                    }
                }
                catch (Exception ex)
                {
                    eventLog.WriteEntry("Error setting RadiusAccessChallengeReplyMessage in registry. " + ex.Message, EventLogEntryType.Error, 4028);
                    Log.AddText(string.Format("Error setting RadiusAccessChallengeReplyMessage in registry: {0}{1}", System.Environment.NewLine, ex));
                }
            }

            Log.AddLineBlank();
        }

        #endregion

        #region Database work

        /// <summary>
        /// This performs database work for OneTimeCodeDatabases.
        /// </summary>
        /// <param name="eventLog">The EventLog for Fenrirex Server Service</param>
        private void DoOneTimeCodeDatabaseWork(EventLog eventLog)
        {
            Log.AddHeader2("DoOneTimeCodeDatabaseWork");

            // We want to remove expired codes for all one time code container databases at this time
            Log.AddText("Removing expired codes for one time code container: AD Password Reset");
            try
            {
                // Only the "AD Password Reset" container is cleaned. The using block disposes the
                // database even when Load or RemoveExpiredCodes throws.
                using (Fenrirex.Core.OneTimeCodeDatabase database = new Fenrirex.Core.OneTimeCodeDatabase("AD Password Reset", Log))
                {
                    database.Load();
                    database.RemoveExpiredCodes();
                }
            }
            catch (Exception ex)
            {
                eventLog.WriteEntry("Error removing expired codes for one time code container: AD Password Reset. " + ex.Message, EventLogEntryType.Error, 4022);
                Log.AddText(string.Format("Error removing expired codes for one time code container: {0}.{1}{2}", "AD Password Reset", System.Environment.NewLine, ex));
            }

            Log.AddLineBlank();
        }

        #endregion

        #region Licensing

        /// <summary>
        /// This updates the licence usage count for a product if the product is licensed.
        /// </summary>
        /// <param name="product">The product that this call is for - MFA or PSM.</param>
        /// <param name="manager">A manager that determines licensed property values for an entire product</param>
        /// <param name="eventLog">The EventLog for Fenrirex Server Service</param>
        /// <param name="now">The current DateTime of this process instance.</param>
        private void DoLicenceUsageWork(LicenceProducts product, LicenceManager manager, EventLog eventLog, DateTime now)
        {
            Log.AddHeader2("DoLicenceUsageWork");
            Log.AddText(string.Format("Received Values               product: {0}", product));
            Log.AddText(string.Format("                       manager exists: {0}", manager != null));

            Log.AddText(string.Format("Calling GetLicenceSettings({0})", product));
            // When there are no settings for the product, the method writes only to the text log
            // and creates no event entry.
            LicenceSettings licenceSettings = manager.GetLicenceSettings(product);

            if (licenceSettings == null)
            {
                Log.AddText("Unable to do licence usage work as LicenceSettings does not exist.");
                Log.AddLineBlank();
                return;
            }

            if (licenceSettings.HasLicence())
            {
                try
                {
                    eventLog.WriteEntry("Processing licence usage information for " + licenceSettings.LicenceProduct.ToString().ToUpper() + ".", EventLogEntryType.Information, 1944);
                    Log.AddText("Processing licence usage information for " + licenceSettings.LicenceProduct.ToString().ToUpper() + ".");

                    LicenceUsage usage = manager.GetLicenceUsage(licenceSettings.LicenceProduct);

                    // While usage is still being calculated, nothing is updated on this pass. The
                    // caller still moves the daily due time forward, so the next attempt comes a
                    // day later.
                    if (usage.IsCalculating)
                    {
                        Log.AddText("Licence usage is still being calculated for " + licenceSettings.LicenceProduct.ToString().ToUpper() + ".");
                    }
                    else
                    {
                        Log.AddText("Calling UpdateLicencesUsed()");
                        usage.UpdateLicencesUsed();

                        Log.AddText(string.Format("HasUsage: {0}", usage.HasUsage));
                        if (usage.HasUsage)
                        {
                            // The percentage uses integer maths and truncates. 95 of 100 gives 95
                            // and 9 of 10 gives 90. A LicenceQuantity of zero throws
                            // DivideByZeroException, which the catch below reports.
                            int percentageUsed = (usage.LicencesUsed * 100) / usage.LicenceQuantity;
                            Log.AddText(string.Format("percentageUsed: {0}", percentageUsed));

                            // Log to alert administrators if close to using all licences
                            if (usage.UsedGraceExeeded)
                            {
                                // The grace-exceeded check comes first and wins whatever the
                                // percentage is. After that come over 100, then over 90, then
                                // information. For example, 91 of 100 gives a warning and exactly
                                // 90 gives information.
                                Log.AddText(string.Format("Critical: {0}% used. Currently using {1} out of {2} {3} licences.", percentageUsed, usage.LicencesUsed, usage.LicenceQuantity, licenceSettings.LicenceProduct.ToString().ToUpper()));
                                eventLog.WriteEntry(string.Format("Critical: {0}% used. Currently using {1} out of {2} {3} licences.", percentageUsed, usage.LicencesUsed, usage.LicenceQuantity, licenceSettings.LicenceProduct.ToString().ToUpper()) + "Fenrirex services have stopped functioning due to insufficient licences being available. Please contact sales@vendor.example regarding additional licences.", EventLogEntryType.Error, 3766);
                            }
                            else if (percentageUsed > 100)
                            {
                                Log.AddText(string.Format("Attention: {0}% used. Currently using {1} out of {2} {3} licences.", percentageUsed, usage.LicencesUsed, usage.LicenceQuantity, licenceSettings.LicenceProduct.ToString().ToUpper()));
                                eventLog.WriteEntry(string.Format("Attention: {0}% used. Currently using {1} out of {2} {3} licences.\r\n", percentageUsed, usage.LicencesUsed, usage.LicenceQuantity, licenceSettings.LicenceProduct.ToString().ToUpper()) + "Please contact sales@vendor.example regarding additional licences.", EventLogEntryType.Error, 3765);
                            }
                            else if (percentageUsed > 90)
                            {
                                Log.AddText(string.Format("Warning: Available licences are {0}% used. Currently using {1} out of {2} {3} licences.", percentageUsed, usage.LicencesUsed, usage.LicenceQuantity, licenceSettings.LicenceProduct.ToString().ToUpper()));
                                eventLog.WriteEntry(string.Format("Warning: Available licences are {0}% used.\r\nCurrently using {1} out of {2} {3} licences.", percentageUsed, usage.LicencesUsed, usage.LicenceQuantity, licenceSettings.LicenceProduct.ToString().ToUpper()), EventLogEntryType.Warning, 2776);
                            }
                            else
                            {
                                Log.AddText(string.Format("Licence usage count successfully updated. Currently using {0} out of {1} {2} licences.", usage.LicencesUsed, usage.LicenceQuantity, licenceSettings.LicenceProduct.ToString().ToUpper()));
                                eventLog.WriteEntry(string.Format("Licence usage successfully updated.\r\nCurrently using {0} out of {1} {2} licences.", usage.LicencesUsed, usage.LicenceQuantity, licenceSettings.LicenceProduct.ToString().ToUpper()), EventLogEntryType.Information, 1955);
                            }
                        }
                        else
                        {
                            Log.AddText("Unable to determine licence usage for " + licenceSettings.LicenceProduct.ToString().ToUpper() + ".");
                            eventLog.WriteEntry("Unable to determine licence usage for " + licenceSettings.LicenceProduct.ToString().ToUpper() + ".", EventLogEntryType.Error, 4056);
                        }
                    }
                }
                catch (Exception ex)
                {
                    eventLog.WriteEntry("Error updating licence usage count information for " + licenceSettings.LicenceProduct.ToString().ToUpper() + ". " + ex.Message, EventLogEntryType.Error, 4010);
                    Log.AddText(string.Format("Error updating licence usage count information for {0}. {1}", licenceSettings.LicenceProduct.ToString().ToUpper(), ex));
                }
            }
            else
            {
                Log.AddText("Skipping licence work for " + licenceSettings.LicenceProduct.ToString().ToUpper() + " as no licence exists.");
            }

            Log.AddLineBlank();
        }

        /// <summary>
        /// This performs licence expiry logging work. If the licence or other element  is due to 
        /// expire, and error or warning is logged. A licence alert may also be sent.
        /// </summary>
        /// <param name="product">The product that this call is for - MFA or PSM.</param>
        /// <param name="manager">A manager that determines licensed property values for an entire product</param>
        /// <param name="eventLog">The EventLog for Fenrirex Server Service</param>
        private void LogExpiryInfo(LicenceProducts product, LicenceManager manager, EventLog eventLog)
        {
            Log.AddHeader2("LogExpiryInfo");
            Log.AddText(string.Format("Received Values               product: {0}", product));

            // An unlicensed product produces no event entries at all, only a text log line.
            if (manager.HasLicence(product))
            {
                LicenceDetails licenceDetails = manager.GetLicenceDetails(product);

                // Expired and in-warning-period are checked as alternatives. The activation and
                // last-update checks below run whatever result they give.
                if (licenceDetails.HasExpired())
                {
                    eventLog.WriteEntry("The installed licence for " + licenceDetails.ProductName + " has expired." + System.Environment.NewLine + "To restore Fenrirex services functionality update your licence. Contact sales@vendor.example for assistance.", EventLogEntryType.Error, 4061);
                    Log.AddText("The installed licence for " + licenceDetails.ProductName + " has expired.");
                }
                else if (licenceDetails.InLicenceTtlWarningPeriod())
                {
                    eventLog.WriteEntry(string.Format("The installed licence for {0} will expire in {1} days.{2}", licenceDetails.ProductName, licenceDetails.LicenceTTLinDays(), System.Environment.NewLine) + "To keep Fenrirex services functioning update your licence ASAP. Contact sales@vendor.example for assistance.", EventLogEntryType.Warning, 2114);
                    Log.AddText(string.Format("The installed licence for {0} will expire in {1} days.", licenceDetails.ProductName, licenceDetails.LicenceTTLinDays()));
                }

                Log.AddText("Checking the existing activation code.");
                // Log regardless of online/offline status
                if (!manager.VerifyActivationCode(product))
                {
                    // The activation checks run only when the stored activation code fails
                    // verification.
                    if (licenceDetails.ActivationGracePeriodExpired())
                    {
                        eventLog.WriteEntry(string.Format("The {0} day grace period for activating the {1} licence has expired.{2}", 30, licenceDetails.ProductName, System.Environment.NewLine) + "To restore Fenrirex services functionality ensure the server has Internet connectivity and restart the " + Fenrirex.Core.EventLogs.FenrirexServerService + ". Contact support@vendor.example for assistance.", EventLogEntryType.Error, 4062);
                        Log.AddText(string.Format("The {0} day grace period for activating the {1} licence has expired.", 30, licenceDetails.ProductName));
                    }
                    // Warning has 14 days to rectify
                    else if (licenceDetails.ActivationGracePeriodDaysRemaining() < 14)
                    {
                        // For example, 10 days left logs a warning and 14 days logs nothing,
                        // because the test is strictly less than 14.
                        eventLog.WriteEntry(string.Format("The {0} day grace period for activating the {1} licence will expire in {2} days.{3}", 30, licenceDetails.ProductName, licenceDetails.ActivationGracePeriodDaysRemaining(), System.Environment.NewLine) + "To maintain Fenrirex services functionality ensure the server has Internet connectivity ASAP. Contact support@vendor.example for assistance.", EventLogEntryType.Warning, 3107);
                        Log.AddText(string.Format("The {0} day grace period for activating the {1} licence will expire in {2} days.", 30, licenceDetails.ProductName, licenceDetails.ActivationGracePeriodDaysRemaining()));
                    }
                }

                // For example, 15 days left logs nothing, 10 days logs a warning, and 7 days logs
                // a warning plus a licence alert. When the period has expired, an error entry and
                // an alert are both sent.
                if (licenceDetails.LastUpdateGracePeriodExpired())
                {
                    eventLog.WriteEntry(string.Format("The {0} day grace period for reporting {1} licence usage information to Fenrirex for has expired.{2}", 60, licenceDetails.ProductName, System.Environment.NewLine) + "To restore Fenrirex services functionality ensure the server has Internet connectivity and restart the " + Fenrirex.Core.EventLogs.FenrirexServerService + ". Contact support@vendor.example for assistance.", EventLogEntryType.Error, 4063);
                    Log.AddText(string.Format("The {0} day grace period for reporting {1} licence usage information to Fenrirex for has expired.", 60, licenceDetails.ProductName));

                    // A new AlertManager is built for each alert and writes to the same text log.
                    new Fenrirex.Core.AlertManager(Log).SendLicenceAlert(string.Format("The {0} day grace period for reporting {1} licence usage information to Fenrirex for has expired.{2}", 60, licenceDetails.ProductName, System.Environment.NewLine) + "To restore Fenrirex services functionality ensure the server has Internet connectivity and restart the " + Fenrirex.Core.EventLogs.FenrirexServerService + ".", EventLogEntryType.Error);
                }
                else if (licenceDetails.LastUpdateGracePeriodDaysRemaining() <= 14)
                {
                    eventLog.WriteEntry(string.Format("The {0} day grace period for reporting {1} licence usage information to Fenrirex will expire in {2} days.{3}", 60, licenceDetails.ProductName, licenceDetails.LastUpdateGracePeriodDaysRemaining(), System.Environment.NewLine) + "To maintain Fenrirex services functionality ensure the server has Internet connectivity ASAP. Contact support@vendor.example for assistance.", EventLogEntryType.Warning, 3108);
                    Log.AddText(string.Format("The {0} day grace period for reporting {1} licence usage information to Fenrirex will expire in {2} days.", 60, licenceDetails.ProductName, licenceDetails.LastUpdateGracePeriodDaysRemaining()));

                    // Licensing gets an alert in the last week
                    if (licenceDetails.LastUpdateGracePeriodDaysRemaining() <= 7)
                    {
                        new Fenrirex.Core.AlertManager(Log).SendLicenceAlert(string.Format("The {0} day grace period for reporting {1} licence usage information to Fenrirex will expire in {2} days.{3}", 60, licenceDetails.ProductName, licenceDetails.LastUpdateGracePeriodDaysRemaining(), System.Environment.NewLine) + "To maintain Fenrirex services functionality ensure the server has Internet connectivity ASAP.", EventLogEntryType.Warning);
                    }
                }
            }
            else
            {
                Log.AddText(string.Format("A licence for {0} is not installed, nothing to log.", product));
            }

            Log.AddText("Expiry information logging complete.");
            Log.AddLineBlank();
        }

        /// <summary>
        /// This performs licence reporting work for the product specified if the product is licensed.
        /// </summary>
        /// <param name="product">The product that this call is for - MFA or PSM.</param>
        /// <param name="licenceManager">A manager that determines licensed property values for an entire product</param>
        /// <param name="eventLog">The EventLog for Fenrirex Server Service</param>
        /// <param name="now">The current DateTime of this process instance.</param>
        /// <returns>True if the check was performed, otherwise false.</returns>
        private bool DoOnlineLicenceUsageWork(LicenceProducts product, LicenceManager licenceManager, EventLog eventLog, DateTime now)
        {
            Log.AddHeader2("DoOnlineLicenceUsageWork");
            Log.AddText(string.Format("Received Values               product: {0}", product));
            Log.AddText(string.Format("                       manager exists: {0}", licenceManager != null));

            // The result stays false unless usage was actually sent. The caller moves the weekly
            // due time forward only when some product returns true.
            bool result = false;
            Log.AddText(string.Format("Calling GetLicenceSettings({0})", product));
            LicenceSettings licenceSettings = licenceManager.GetLicenceSettings(product);

            if (licenceSettings == null)
            {
                Log.AddText(string.Format("Unable to do licence work as LicenceSettings does not exist for {0}.", product));
                Log.AddLineBlank();
                return result;
            }

            if (licenceSettings.HasLicence())
            {
                Log.AddText("Processing licence for " + licenceSettings.LicenceProduct.ToString().ToUpper() + ".");
            }
            else
            {
                Log.AddText("Skipping licence work for " + licenceSettings.LicenceProduct.ToString().ToUpper() + " as no licence settings exists.");
                Log.AddLineBlank();
                return result;
            }

            Log.AddText(string.Format("Calling GetLicenceDetails({0})", product));
            LicenceDetails licenceDetails = licenceManager.GetLicenceDetails(product);

            if (licenceDetails == null)
            {
                Log.AddText("Skipping licence work for " + licenceSettings.LicenceProduct.ToString().ToUpper() + " as no licence details exists.");
                Log.AddLineBlank();
                return result;
            }

            Log.AddText("Product Name: " + licenceDetails.ProductName);
            Log.AddText("Licence Key: " + licenceDetails.LicenceKey);

            try
            {
                LicenceUsage usage = licenceManager.GetLicenceUsage(licenceSettings.LicenceProduct);

                Log.AddText(string.Format("HasUsage: {0}", usage.HasUsage));
                if (usage.HasUsage)
                {
                    Log.AddText(string.Format("Offline: {0}", licenceDetails.Offline));

                    // An offline licence returns false. If no product is online, the reporting due
                    // time stays in the past and this path is checked again on every primary tick.
                    if (licenceDetails.Offline)
                    {
                        Log.AddText("Offline licences do not report usage to Fenrirex.");
                    }
                    else
                    {
                        Log.AddText(string.Format("Calling SendUsage({0}, {1})", usage.LicencesUsed, licenceDetails.LicenceKey));
                        // Sending uses the count from GetLicenceUsage as it is. Unlike the local
                        // usage work, this path does not call UpdateLicencesUsed first.
                        licenceManager.SendUsage(usage.LicencesUsed, licenceDetails.LicenceKey);
                        Log.AddText("Licence usage successfully reported to Fenrirex for " + licenceSettings.LicenceProduct.ToString().ToUpper() + ".");
                        eventLog.WriteEntry("Licence usage successfully reported to Fenrirex for " + licenceSettings.LicenceProduct.ToString().ToUpper() + ".", EventLogEntryType.Information, 1956);

                        result = true;
                    }
                }
                else
                {
                    eventLog.WriteEntry("Unable to determine licence usage for " + licenceSettings.LicenceProduct.ToString().ToUpper() + ".", EventLogEntryType.Error, 4056);
                    // Missing usage data is reported as an error and the result stays false, so
                    // reporting is tried again on the next tick.
                    Log.AddText("Unable to determine licence usage for " + licenceSettings.LicenceProduct.ToString().ToUpper() + ".");
                }
            }
            catch (Exception ex)
            {
                eventLog.WriteEntry("Error updating licence usage information for " + licenceSettings.LicenceProduct.ToString().ToUpper() + ". " + ex.Message, EventLogEntryType.Error, 4010);
                Log.AddText(string.Format("Error updating licence usage information for {0}. {1}", licenceSettings.LicenceProduct.ToString().ToUpper(), ex));
            }

            Log.AddText(string.Format("Returning: {0}", result));
            Log.AddLineBlank();

            return result;
        }

        /// <summary>
        /// This performs licence update work for the product specified if the product is licensed.
        /// </summary>
        /// <param name="product">The product that this call is for - MFA or PSM.</param>
        /// <param name="licenceManager">A manager that determines licensed property values for an entire product</param>
        /// <param name="eventLog">The EventLog for Fenrirex Server Service</param>
        /// <param name="now">The current DateTime of this process instance.</param>
        /// <returns>True if the check was performed, otherwise false.</returns>
        private bool DoOnlineLicenceUpdateWork(LicenceProducts product, LicenceManager licenceManager, EventLog eventLog, DateTime now)
        {
            Log.AddHeader2("DoOnlineLicenceUpdateWork");
            Log.AddText(string.Format("Received Values               product: {0}", product));
            Log.AddText(string.Format("                       manager exists: {0}", licenceManager != null));

            // The result is true only after a successful cloud update and save. Activation success
            // or failure below does not change it.
            bool result = false;
            Log.AddText(string.Format("Calling GetLicenceSettings({0})", product));
            LicenceSettings licenceSettings = licenceManager.GetLicenceSettings(product);

            if (licenceSettings == null)
            {
                Log.AddText("Unable to do licence work as LicenceSettings does not exist.");
                Log.AddLineBlank();
                return result;
            }

            if (licenceSettings.HasLicence())
            {
                Log.AddText("Processing licence for " + licenceSettings.LicenceProduct.ToString().ToUpper() + ".");
            }
            else
            {
                Log.AddText("Skipping licence work for " + licenceSettings.LicenceProduct.ToString().ToUpper() + " as no licence exists.");
                Log.AddLineBlank();
                return result;
            }

            Log.AddText(string.Format("Calling GetLicenceDetails({0})", product));
            LicenceDetails licenceDetails = licenceManager.GetLicenceDetails(product);

            Log.AddText("Product Name: " + licenceDetails.ProductName);
            Log.AddText("Licence Key: " + licenceDetails.LicenceKey);

            // If the licence key does not exist, we cannot perform any operation
            if (!string.IsNullOrEmpty(licenceDetails.LicenceKey))
            {
                // An empty licence key skips both the update and the activation, and the method
                // returns false.
                Log.AddText("Determining if licence should be updated for " + licenceSettings.LicenceProduct.ToString().ToUpper() + ".");

                // Offline licences need no evaluation
                if (licenceDetails.Offline)
                {
                    Log.AddText("Offline licence found. No further Licensing tasks will occur.");
                    Log.AddLineBlank();
                }
                else
                {
                    // Update the licence file from the cloud
                    try
                    {
                        eventLog.WriteEntry("Starting check for updated " + licenceSettings.LicenceProduct.ToString().ToUpper() + " licence.", EventLogEntryType.Information, 1945);
                        Log.AddText("Starting check for updated licence for " + licenceSettings.LicenceProduct.ToString().ToUpper() + ".");

                        // The licence is saved only when the cloud update reports success, so an
                        // unchanged licence is not rewritten.
                        if (licenceManager.UpdateLicenceFromCloud(product))
                        {
                            Log.AddText("The licence for " + licenceSettings.LicenceProduct.ToString().ToUpper() + " was successfully updated from the Cloud.");
                            eventLog.WriteEntry("Licence was successfully updated from the Cloud for " + licenceSettings.LicenceProduct.ToString().ToUpper() + ".", EventLogEntryType.Information, 1946);
                            Log.AddText(string.Format("Calling Save({0})", product));
                            // Only need to save if there were changes
                            licenceManager.Save(product);
                            result = true;
                        }
                        else
                        {
                            Log.AddText("The licence update from the Cloud for " + licenceSettings.LicenceProduct.ToString().ToUpper() + " was not successful.");
                            eventLog.WriteEntry("The licence update from the Cloud for " + licenceSettings.LicenceProduct.ToString().ToUpper() + " was not successful.", EventLogEntryType.Warning, 2113);
                        }
                    }
                    catch (Exception ex)
                    {
                        eventLog.WriteEntry("Error occurred updating licence for " + licenceSettings.LicenceProduct.ToString().ToUpper() + ": " + ex.Message, EventLogEntryType.Error, 4011);
                        Log.AddText(string.Format("Error occurred updating licence for {0}: {1}", licenceSettings.LicenceProduct.ToString().ToUpper(), ex));
                    }

                    // Check if license file activation is required
                    Log.AddText("Activation code: " + licenceSettings.ActivationCode);
                    // Activation runs whether or not the cloud update succeeded. With no code it
                    // activates, a code that verifies is kept, and a code that does not verify is
                    // replaced. Activation failures go only to the text log.
                    if (string.IsNullOrEmpty(licenceSettings.ActivationCode))
                    {
                        try
                        {
                            Log.AddText("Activating licence...");
                            licenceManager.ActivateProduct(product);
                            Log.AddText("ActivationCode: " + licenceSettings.ActivationCode);
                            licenceManager.Save(product);
                        }
                        catch (Exception e)
                        {
                            Log.AddText(string.Format("The licence for {0} could not be activated. {1}", licenceSettings.LicenceProduct.ToString().ToUpper(), e));
                        }
                    }
                    else if (licenceManager.VerifyActivationCode(product))
                    {
                        Log.AddText("Activation code for " + licenceSettings.LicenceProduct.ToString().ToUpper() + " is valid.");
                    }
                    else
                    {
                        try
                        {
                            Log.AddText("Activation code for " + licenceSettings.LicenceProduct.ToString().ToUpper() + " is not valid.");
                            Log.AddText("Activating licence...");
                            licenceManager.ActivateProduct(product);
                            Log.AddText("New Activation code: " + licenceSettings.ActivationCode);
                            licenceManager.Save(product);
                        }
                        catch (Exception e)
                        {
                            Log.AddText(string.Format("The licence for {0} could not be activated. {1}", licenceSettings.LicenceProduct.ToString().ToUpper(), e));
                        }
                    }
                }
            }

            Log.AddText(string.Format("Returning: {0}", result));
            Log.AddLineBlank();

            return result;
        }
        #endregion

        #region Remediation

        /// <summary>
        /// This performs remendiation work between once and twice a day as required.
        /// </summary>
        /// <param name="globalSettings">The GlobalSettings retrieved from AD.</param>
        /// <param name="remediation">The Remediation object for this process instance.</param>
        /// <param name="licenceManager">A manager that determines licensed property values for an entire product</param>
        /// <param name="eventLog">The EventLog for Fenrirex Server Service</param>
        /// <param name="rightNow">The current DateTime of this process instance.</param>
        public void DoMidnightRemediationWork(GlobalSettings globalSettings, Remediation remediation, LicenceManager licenceManager, EventLog eventLog, DateTime rightNow)
        {
            Log.AddHeader2("DoMidnightRemediationWork");
            Log.AddText(string.Format("Received Values globalSettings exists: {0}", globalSettings != null));
            Log.AddText(string.Format("                   remediation exists: {0}", remediation != null));

            // Hidden feature for remediation testing
            // Note that this does not impact on remediation relating to Shared and Breached passwords
            Registry registry = new Registry();
            // The value is read as a DWord with 0 as the default, so an absent value leaves the
            // normal schedule in place.
            object forceSetting = registry.GetValue("ForceMidnightRemediationWork", Microsoft.Win32.RegistryValueKind.DWord, 0);
            int value = (int)forceSetting;
            if (value == 1)
            {
                Log.AddText("ForceMidnightRemediationWork: True");
                // A fixed past midnight is set, so the check below finds the work due and on a
                // midnight, and it runs on this tick.
                _nextMidnightRemediationWorkUpdate = new DateTime(2020, 1, 1, 0, 0, 0);
            }

            Log.AddText(string.Format("Midnight Remediation Running: {0}", _midnightRemediationRunning));
            Log.AddText("Next Midnight Remediation Work: " + _nextMidnightRemediationWorkUpdate.ToString("F"));
            if (!_midnightRemediationRunning && _nextMidnightRemediationWorkUpdate < rightNow)
            {
                // We are just looking for the Midnight Hour here. An error condition is no big deal as remediation work can just occur on the next hour
                if (_nextMidnightRemediationWorkUpdate.Hour == 0 && _nextMidnightRemediationWorkUpdate.Minute == 0 && _nextMidnightRemediationWorkUpdate.Second == 0)
                {
                    // The guard is raised for both product steps. Each step catches its own
                    // errors, so the due time still moves forward if one of them fails.
                    _midnightRemediationRunning = true;
                    Log.AddText("MidnightRemediationRunning set to true");
                    Log.AddText("Midnight found");

                    // Expired passwords and dormant AD accounts need a PSM licence. Dormant MFA
                    // accounts below need an MFA licence. With neither, only the due time moves
                    // forward.
                    if (licenceManager.HasLicence(LicenceProducts.SecurityManagement))
                    {
                        try
                        {
                            Log.AddText("Calling ProcessExpiredPasswordsDormantAdAccounts");
                            remediation.ProcessExpiredPasswordsDormantAdAccounts();
                        }
                        catch (Exception ex)
                        {
                            eventLog.WriteEntry("Error processing Expired Passwords and Dormant AD Accounts. " + ex.Message, EventLogEntryType.Error, 4017);
                            Log.AddText(string.Format("Error processing Expired Passwords and Dormant AD Accounts. {0}", ex));
                        }
                    }

                    if (licenceManager.HasLicence(LicenceProducts.AuthenticationServer))
                    {

                        try
                        {
                            Log.AddText("Calling ProcessDormantMfaAccounts");
                            remediation.ProcessDormantMfaAccounts();
                        }
                        catch (Exception ex)
                        {
                            eventLog.WriteEntry("Error processing Dormant MFA Accounts. " + ex.Message, EventLogEntryType.Error, 4015);
                            Log.AddText(string.Format("Error processing Dormant MFA Accounts. {0}", ex));
                        }
                    }

                    // A day is added to the target itself, not to rightNow, so it stays on 00:00.
                    _nextMidnightRemediationWorkUpdate = _nextMidnightRemediationWorkUpdate.Add(_passwordExpiryWorkUpdateUpdateInterval);
                    Log.AddText("Next Midnight Remediation Work Update = " + _nextMidnightRemediationWorkUpdate.ToString("F"));
                    _midnightRemediationRunning = false;
                    Log.AddText("MidnightRemediationRunning set to false");
                }
                else
                {
                    Log.AddText("Midnight not found.");

                    // Calculate when the next midnight remediation work should be done
                    _nextMidnightRemediationWorkUpdate = new DateTime(rightNow.Year, rightNow.Month, rightNow.Day, 0, 0, 0).Add(_passwordExpiryWorkUpdateUpdateInterval);
                    Log.AddText("Next Midnight Remediation Work Update = " + _nextMidnightRemediationWorkUpdate.ToString("F"));
                }
            }
            else
            {
                Log.AddText("Midnight Remediation Work not required yet.");
            }

            Log.AddLineBlank();
        }

        /// <summary>
        /// This performs Shared Password Remediation work as scheduled.
        /// </summary>
        /// <param name="globalSettings">The GlobalSettings retrieved from AD.</param>
        /// <param name="remediation">The Remediation object for this process instance.</param>
        /// <param name="eventLog">The EventLog for Fenrirex Server Service</param>
        /// <param name="rightNow">The current DateTime of this process instance.</param>
        public void DoSharedBreachedBlankPasswordRemediationWork(GlobalSettings globalSettings, Remediation remediation, EventLog eventLog, DateTime rightNow)
        {
            Log.AddHeader1("DoSharedBreachedBlankPasswordRemediationWork");
            Log.AddText(string.Format("Received Values globalSettings exists: {0}", globalSettings != null));
            Log.AddText(string.Format("                   remediation exists: {0}", remediation != null));

            try // any of the remediation work creates AD, PSM and RADIUS events so this must be wrapped in a try/catch
            {
                Log.AddText(string.Format("Password Remediation Running: {0}", _passwordRemediationRunning));
                Log.AddText("Next Password Remediation Check: " + _nextRemediationCheck.ToString("F"));
                // The pass is due when the value copied from PsmScheduleStart at the start of the
                // tick has passed.
                if (!_passwordRemediationRunning && _nextRemediationCheck < rightNow)
                {
                    _passwordRemediationRunning = true;
                    Log.AddText("PasswordRemediationRunning set to true");

                    try
                    {
                        Log.AddText("Calling SyncHashDatabase");
                        // Hash sync runs first. Each of the four steps has its own try block, so
                        // later steps still run after an earlier one fails.
                        remediation.SyncHashDatabase();
                    }
                    catch (Exception ex)
                    {
                        eventLog.WriteEntry("Error syncing Hash Database with Active Directory. " + ex.Message, EventLogEntryType.Error, 4019);
                        Log.AddText(string.Format("Error syncing Hash Database with Active Directory. {0}", ex));
                    }

                    try
                    {
                        Log.AddText("Calling ProcessSharedPasswords");
                        remediation.ProcessSharedPasswords();
                    }
                    catch (Exception ex)
                    {
                        eventLog.WriteEntry("Error processing Shared Passwords. " + ex.Message, EventLogEntryType.Error, 4064);
                        Log.AddText(string.Format("Error processing Shared Passwords. {0}", ex));
                    }

                    try
                    {
                        Log.AddText("Calling ProcessBreachedPasswords");
                        remediation.ProcessBreachedPasswords();
                    }
                    catch (Exception ex)
                    {
                        eventLog.WriteEntry("Error processing Breached Passwords. " + ex.Message, EventLogEntryType.Error, 4018);
                        Log.AddText(string.Format("Error processing Breached Passwords. {0}", ex));
                    }

                    try
                    {
                        Log.AddText("Calling ProcessBlankPasswords");
                        remediation.ProcessBlankPasswords();
                    }
                    catch (Exception ex)
                    {
                        eventLog.WriteEntry("Error processing Blank Passwords. " + ex.Message, EventLogEntryType.Error, 4027);
                        Log.AddText(string.Format("Error processing Blank Passwords. {0}", ex));
                    }

                    Log.AddText(string.Format("PsmScheduleRepeatCycle: {0}", globalSettings.PsmScheduleRepeatCycle));
                    if (globalSettings.PsmScheduleRepeatCycle == RepeatCycle.Disabled)
                    {
                        // Disabled sets the due time to MaxValue, and that value is saved as
                        // PsmScheduleStart. Later ticks read MaxValue back, so no pass runs until
                        // the setting changes.
                        _nextRemediationCheck = DateTime.MaxValue;
                        Log.AddText("Next Password Remediation Check: " + _nextRemediationCheck.ToString("F"));
                    }
                    else
                    {
                        Log.AddText("PsmScheduleStart: " + globalSettings.PsmScheduleStart.ToString("F"));
                        Log.AddText(string.Format("PsmScheduleRecur: {0}", globalSettings.PsmScheduleRecur));

                        // With a recur count of 0 or less, the loop is skipped and the past due
                        // time is saved unchanged. That makes the next tick due again.
                        if (globalSettings.PsmScheduleRecur > 0)
                        {
                            // Find the first repeat cycle after now.
                            while (_nextRemediationCheck < rightNow)
                            {
                                DateTime sourceDate = globalSettings.PsmScheduleStart;
                                DateTime minDate = DateTime.MinValue;

                                // MinValue plus one minute is treated as "no start set", so the
                                // next time becomes rightNow plus one cycle. Otherwise the loop
                                // steps from the last due time, one cycle at a time, until it is
                                // past now.
                                if (DateTime.Compare(sourceDate, minDate.AddMinutes(1)) == 0)
                                {
                                    Log.AddText("PsmScheduleStart was set to minimum");
                                    _nextRemediationCheck = Fenrirex.Core.Common.AddRepeatCycle(rightNow, globalSettings.PsmScheduleRepeatCycle, globalSettings.PsmScheduleRecur);
                                    Log.AddText("Next Password Remediation Check: " + _nextRemediationCheck.ToString("F"));
                                }
                                else
                                {
                                    // For example, a daily cycle with recur 1 and a due time of
                                    // 02:00, run three days late at 02:10, steps one day at a
                                    // time. It lands on the first 02:00 after now, keeping the
                                    // time of day.
                                    _nextRemediationCheck = Fenrirex.Core.Common.AddRepeatCycle(_nextRemediationCheck, globalSettings.PsmScheduleRepeatCycle, globalSettings.PsmScheduleRecur);
                                    Log.AddText("Next Password Remediation Check: " + _nextRemediationCheck.ToString("F"));
                                }
                            }
                        }
                    }

                    eventLog.WriteEntry("Next Password Security Management Shared and Breached password processing schedule set to " + _nextRemediationCheck.ToString("F"), EventLogEntryType.Information, 1953);
                    Log.AddText("Next Password Security Management Shared and Breached password processing schedule set to " + _nextRemediationCheck.ToString("F"));

                    // The new due time is saved into the shared settings. The next tick reads it
                    // back as _nextRemediationCheck.
                    globalSettings.PsmScheduleStart = _nextRemediationCheck;
                    Log.AddText(string.Format("PsmScheduleStart: {0}", globalSettings.PsmScheduleStart));
                    globalSettings.Save();

                    _passwordRemediationRunning = false;
                    Log.AddText("PasswordRemediationRunning set to false");
                }
                else
                {
                    Log.AddText("Password Remediation not required.");
                }
            }
            catch (Exception ex)
            {
                eventLog.WriteEntry("Error performing scheduled Password Security Management remediation. " + ex.Message, EventLogEntryType.Error, 4016);
                Log.AddText(string.Format("Error performing scheduled Password Security Management remediation. {0}", ex));
                // Clearing the guard here lets the next due tick try again after an unexpected
                // error. No new due time is saved on this path.
                _passwordRemediationRunning = false;
                Log.AddText("PasswordRemediationRunning = false");
            }

            Log.AddLineBlank();
        }

        #endregion

        #region Primary Fenrirex Server

        /// <summary>
        /// Determines if the server running the process is the primary Fenrirex Server. There can be an 
        /// item in clashes in licensing reporting and tenancy, so the primary server must be used for a number 
        /// of reporting tasks.
        /// </summary>
        /// <param name="eventLog">The EventLog for Fenrirex Server Service</param>
        /// <returns>True if this is the primary Fenrirex Server. False if it is not.</returns>
        public bool IsPrimaryFenrirexServer(EventLog eventLog)
        {
            Log.AddHeader1("IsPrimaryFenrirexServer");

            bool isPrimaryFenrirexServer = false;

            // Get global settings
            GlobalSettings globalSettings;
            try
            {
                Log.AddText("Getting global settings.");
                // This call is GetGlobalSettings, not the NoCache variant that the timer callback
                // uses.
                globalSettings = Fenrirex.Core.Singleton.Instance().GetGlobalSettings();

                if (globalSettings == null)
                {
                    throw new ApplicationException("Global settings were not returned.");
                }

                Log.AddText("Global settings loaded.");
            }
            catch (Exception ex)
            {
                Log.AddText(string.Format("Error getting global settings. {0}", ex));
                eventLog.WriteEntry("Scheduled tasks will not be performed. Unable to locate the global settings: " + ex.Message, EventLogEntryType.Warning, 2110);
                Log.AddText("Returning False");
                Log.AddLineBlank();
                return false;
            }

            try
            {
                // The searcher comes from the domain root and is disposed by the using block.
                using (DirectorySearcher searcher = Fenrirex.Core.Singleton.Instance().GetDomainControllerManager().GetDomainRootSearcher())
                {
                    searcher.SearchScope = System.DirectoryServices.SearchScope.Subtree;
                    searcher.PropertyNamesOnly = false;

                    searcher.PropertiesToLoad.Add("member");

                    // GUIDServers must parse as a Guid. A bad value throws FormatException, which
                    // the catch turns into false.
                    searcher.Filter = "(&(objectClass=group)(objectGUID=" + Fenrirex.Core.ActiveDirectoryTools.GetLDAPFilterStringFromGUID(new Guid(globalSettings.GUIDServers)) + "))";
                    Log.AddText("Search Filter: " + searcher.Filter);

                    SearchResult result = searcher.FindOne();

                    // If the group is not found, only a warning is written and the method returns
                    // false.
                    if (result == null)
                    {
                        Log.AddText("Warning: Scheduled tasks will not be performed. Unable to locate the Fenrirex Server Group in Active Directory.");
                        eventLog.WriteEntry("Scheduled tasks will not be performed. Unable to locate the Fenrirex Server Group in Active Directory.", EventLogEntryType.Warning, 3103);
                    }
                    else
                    {
                        // Get a List with servers that are members of the Fenrirex Servers Fenrirex Group.
                        List<string> memberComputers = new List<string>();
                        string localComputer = Fenrirex.Core.ActiveDirectoryTools.GetComputerFQDN();
                        Log.AddText("Local FQDN: " + localComputer);

                        foreach (string member in result.Properties["member"])
                        {
                            Log.AddText("Found DN: " + member);
                            // Member names are turned into lowercase FQDNs. The local name is
                            // compared exactly as GetComputerFQDN returns it.
                            string memberComputer = Fenrirex.Core.ActiveDirectoryTools.GetFQDNFromDN(member).ToLower();
                            Log.AddText("Found FQDN: " + memberComputer);
                            memberComputers.Add(memberComputer);
                        }

                        // Sort the list with servers that are members of the Fenrirex Servers Fenrirex Group.
                        memberComputers.Sort();

                        // Check if the local (running this task) is the first server in the sorted list.
                        if (memberComputers.First() == localComputer)
                        {
                            // Every server sorts the same member list, so servers that see the
                            // same membership agree on one primary. With members srv1 and srv2,
                            // srv1 is primary. An empty group makes First throw, and the catch
                            // returns false.
                            isPrimaryFenrirexServer = true;
                            eventLog.WriteEntry("This server has been detected as the primary Fenrirex Authentication Server.", EventLogEntryType.Information, 1957);
                        }
                        else
                        {
                            isPrimaryFenrirexServer = false;
                            eventLog.WriteEntry("The server " + memberComputers.First() + " was deteccted as the primary Fenrirex Authentication Server.", EventLogEntryType.Information, 1958);
                        }

                        Log.AddText(string.Format("IsPrimaryFenrirexServer = {0}", isPrimaryFenrirexServer));
                    }
                }
            }
            catch (Exception ex)
            {
                eventLog.WriteEntry("Scheduled tasks will not be performed. An error occurred checking the membership of the Fenrirex Servers Group: " + ex.Message, EventLogEntryType.Error, 2112);
                Log.AddText(string.Format("Scheduled tasks will not be performed. An error occurred checking the membership of the Fenrirex Servers Group: {0}", ex));
                // Any lookup failure makes this server non-primary until the next daily check.
                return false;
            }

            Log.AddText(string.Format("Returning {0}", isPrimaryFenrirexServer));
            Log.AddLineBlank();
            return isPrimaryFenrirexServer;
        }

        #endregion

        #region Logging

        public void InitialiseLog()
        {
            // Only the first call creates the log. The field is static, so a stop and start in the
            // same process reuses it.
            if (Log == null)
            {
                Log = Fenrirex.Core.Singleton.Instance().GetLogfile(LogfileName, false);
                Log.SafeLog = true;
                Log.AddHeader1(Fenrirex.Core.EventLogs.FenrirexServerService);
                Log.AddLineBlank();
            }
        }

        #endregion
    }
}
