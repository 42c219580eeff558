/*
 * Hosts the domain controller agent as a background service. StartAsync first sets up the shared
 * process state and log through InitialiseProcess and loads the two policy objects. It then hands
 * the slower setup to a BackgroundWorker, which opens a named pipe host serving a DCAgentChannel
 * and starts a timer. Each timer tick reloads password policy, resets channel state and configures
 * the firewall. From the second eligible tick on, it may also randomise flagged users' AD
 * passwords when this DC holds the PDC emulator role and the schedule is due. StopAsync disposes
 * the timer first and then closes the pipe host.
 */
using System.ComponentModel;
using System.Diagnostics;
using System.DirectoryServices.ActiveDirectory;
using System.Reflection;
using Fenrirex.Core;
using Fenrirex.DomainControllerAgent.COM;
using Fenrirex.PasswordSecurity;
using ServiceWire.NamedPipes;

namespace Fenrirex.DomainControllerAgent.Service;

// Inside the namespace, so that it wins over the shared Fenrirex.EventLog.
using EventLog = System.Diagnostics.EventLog;

public class Service : global::Microsoft.Extensions.Hosting.BackgroundService
{
    private const string LogfileName = "FenrirexDomainControllerAgentService-{0}.log";
    private const string NamedPipeDCAgentChannel = "/DomainControllerAgent/Service";
    /// <summary>
    /// The timer period: the first tick comes 30 seconds after initialisation, and later ticks
    /// every 15 minutes.
    /// </summary>
    private readonly TimeSpan _timerInterval = TimeSpan.FromMinutes(15);
    /// <summary>
    /// Cleared by the first timer tick that sees schema version 8 or higher; it is read and written
    /// only in the timer callback.
    /// </summary>
    private bool _firstRun = true;
    private Timer _timer;
    private string _assemblyVersion;

    /// <summary>
    /// Static so that other code in the process reads the current policy; StartAsync loads it and
    /// each timer tick replaces it with a freshly loaded instance.
    /// </summary>
    public static PasswordSecurityPolicy PasswordSecurityPolicyValues;

    /// <summary>
    /// Loaded only in StartAsync and never refreshed by the timer, so its values stay as they were
    /// read at start until the service restarts.
    /// </summary>
    public static DomainControllerAgentPolicy DomainControllerAgentPolicyValues;

    private NpHost _host;
    private DCAgentChannel _channel;


    /// <summary>
    /// Assigned once by InitialiseProcess; every method here writes through it, so it must be set
    /// before they run.
    /// </summary>
    public static Logfile Log;

    public string ServiceName;

    public Service()
    {
        // This is the event source name, not the SCM name used in Program; it appears in the start
        // and stop messages.
        ServiceName = EventLogs.FenrirexDCAService;
    }

    public override Task StartAsync(CancellationToken cancellationToken)
    {
        try
        {
            // Must run before any Log call below, because it assigns the static Log; its own
            // failure can only be reported to the event log, since no log file exists yet.
            InitialiseProcess();
        }
        catch (Exception e)
        {
            EventLog.WriteEntry(EventLogs.FenrirexDCAService, $"An error occurred initialising the service. {e.Message}", EventLogEntryType.Error, 3403);
        }
        
        
        #region Standard Start

        // Start
        try
        {
            Log.AddHeader2("Start");
            Log.AddText("Calling SetGregorianCalendar", true, [nameof(StartAsync)]);
            
            Calendar.SetGregorianCalendar(Log);

            // Get the service version
            try
            {
                _assemblyVersion = Assembly.GetExecutingAssembly().GetName().FullName;
                _assemblyVersion = _assemblyVersion.Split(',')[1].Trim();
                _assemblyVersion = _assemblyVersion.Split('=')[1].Trim();
            }
            catch (Exception)
            {
                _assemblyVersion = "Version Unknown";
            }


            // Event Log
            EventLog.WriteEntry(EventLogs.FenrirexDCAService, ServiceName + " version " + _assemblyVersion + " was started successfully.",
                EventLogEntryType.Information, 1410);

            // LogFile
            Log.AddText(ServiceName + " version " + _assemblyVersion + " was started successfully.", true, [nameof(StartAsync)]);
        }
        catch (Exception ex)
        {
            EventLog.WriteEntry(EventLogs.FenrirexDCAService, "An error occurred starting the service. " + ex.Message, EventLogEntryType.Error, 3428);
            Log.AddText($"Error starting windows service. {ex}", true, [nameof(StartAsync)]);
        }

        Log.AddText("Protecting domain: " + ActiveDirectoryTools.GetComputerDnsDomainName(), true, [nameof(StartAsync)]);

        // Local Group Policy Settings
        try
        {
            Log.AddText("Creating and calling PasswordSecurityPolicy.Load", true, [nameof(StartAsync)]);
            PasswordSecurityPolicyValues = new PasswordSecurityPolicy(Log);
            PasswordSecurityPolicyValues.Load();

            Log.AddText("Creating and calling GPODCAgent.Load", true, [nameof(StartAsync)]);
            DomainControllerAgentPolicyValues = new DomainControllerAgentPolicy(Log);
            DomainControllerAgentPolicyValues.Load();

            // The disabled flag only produces a warning entry here; nothing in this method stops
            // the worker or the timer from starting.
            if (DomainControllerAgentPolicyValues.DisableDomainControllerAgent)
            {
                Log.AddText("DisableDomainControllerAgent is True. Adding event entry.", true, [nameof(StartAsync)]);
                EventLog.WriteEntry(EventLogs.FenrirexDCAService,
                    "Domain Controller Agent is currently disabled via group policy. No password complexity checks or secure vault updates will be performed and all received password changes will be accepted.",
                    EventLogEntryType.Warning, 2463);
            }
        }
        catch (Exception e)
        {
            Log.AddText("Error: Load group policy. " + e.Message, true, [nameof(StartAsync)]);
            EventLog.WriteEntry(EventLogs.FenrirexDCAService,
                "Error loading group policy." + Environment.NewLine + e.Message, EventLogEntryType.Error, 3430);
        }

        // Start Thread
        try
        {
            // Use a background thread for initialisation as the OS requires a service to return success within 30 seconds of starting otherwise
            // it will give a timeout message. The reason we don't just up the timeout is because the behaviour would be a bit cludgy in that on restart the
            // service initialisation always takes the timeout value to complete.
            Log.AddText("Starting the background worker thread.", true, [nameof(StartAsync)]);
            // DoWork runs ServiceInitialisation on a thread-pool thread, so StartAsync returns
            // while the pipe host is still being opened.
            var bw = new BackgroundWorker();
            bw.DoWork += ServiceInitialisation;
            bw.RunWorkerAsync();
            Log.AddText("Background Service Initialisation thread started.", true, [nameof(StartAsync)]);
        }
        catch (Exception e)
        {
            EventLog.WriteEntry(EventLogs.FenrirexDCAService, "An error occurred starting the service initialisation thread. " + e.Message,
                EventLogEntryType.Error, 3400);
            Log.AddText($"Error starting background worker thread. {e}", true, [nameof(StartAsync)]);
        }

        // Starts ExecuteAsync, which completes at once; the actual work lives on the worker thread
        // and the timer.
        return base.StartAsync(cancellationToken);

        #endregion
    }

    public override Task StopAsync(CancellationToken cancellationToken)
    {
        Log.AddHeader2("Stop");

        // Dispose of the timer
        try
        {
            Log.AddText("Stopping background timer.", true, [nameof(StopAsync)]);
            // Disposed before the host is closed so that no new tick starts while the pipe host
            // shuts down; a repeated stop sees null and skips this.
            if (_timer != null)
            {
                _timer.Dispose();
                _timer = null;
            }
        }
        catch (Exception e)
        {
            EventLog.WriteEntry(EventLogs.FenrirexDCAService, "Error disposing service timer. " + e.Message, EventLogEntryType.Error, 3433);
            Log.AddText($"Error stopping background timer. {e}", true, [nameof(StopAsync)]);
        }

        // Close and dispose host
        try
        {
            Log.AddText("Closing host.", true, [nameof(StopAsync)]);
            // Null-conditional because ServiceInitialisation may not have created the host, for
            // example when stop comes before the worker runs or when construction failed.
            _host?.Close();
            _host?.Dispose();
            EventLog.WriteEntry(EventLogs.FenrirexDCAService, "Named pipe host was closed.", EventLogEntryType.Information, 1411);
            Log.AddText("Named pipe host was closed.", true, [nameof(StopAsync)]);
        }
        catch (Exception ex)
        {
            EventLog.WriteEntry(EventLogs.FenrirexDCAService, "Error closing service host. " + ex.Message, EventLogEntryType.Error, 3431);
            Log.AddText($"Error closing host. {ex}", true, [nameof(StopAsync)]);
        }

        EventLog.WriteEntry(EventLogs.FenrirexDCAService, ServiceName + " version " + _assemblyVersion + " was stopped successfully.",
            EventLogEntryType.Information, 1412);
        Log.AddText(ServiceName + " version " + _assemblyVersion + " was stopped successfully.", true, [nameof(StopAsync)]);


        return base.StopAsync(cancellationToken);
    }

    protected override Task ExecuteAsync(CancellationToken stoppingToken)
    {
        // We call ServiceWire Stop & Dispose in Standard Stop, so no blocking wait required.
        return Task.CompletedTask;
    }


    private void ServiceInitialisation(object sender, DoWorkEventArgs e)
    {
        // Runs on the BackgroundWorker thread; opening the host and creating the timer both happen
        // after StartAsync has already returned.
        Log.AddHeader2(nameof(ServiceInitialisation));

        try
        {
            Log.AddText("Configuring named pipe host.", true, [nameof(ServiceInitialisation)]);

            // The channel object is registered under the IFenrirexDCAgent contract on the pipe
            // named by NamedPipeDCAgentChannel, and clients reach it through that name.
            _channel = new DCAgentChannel();
            _host = new NpHost(NamedPipeDCAgentChannel);
            _host.AddService<FenrirexDCAgentCOM.IFenrirexDCAgent>(_channel);

            Log.AddText("Named pipe host configured successfully.", true, [nameof(ServiceInitialisation)]);
        }
        catch (Exception ex)
        {
            EventLog.WriteEntry(EventLogs.FenrirexDCAService, "An error occurred creating the named pipe host: " + ex.Message, EventLogEntryType.Error, 3401);
            Log.AddText($"Error configuring named pipe host: {ex}", true, [nameof(ServiceInitialisation)]);
        }

        // If construction above failed, _host is still null and Open throws; that exception lands
        // in this catch and is reported as event 3402.
        try
        {
            Log.AddText("Opening named pipe host.", true, [nameof(ServiceInitialisation)]);

            // open the channel
            _host.Open();

            // Event Log
            EventLog.WriteEntry(EventLogs.FenrirexDCAService,
                "The named pipe host is now available.", EventLogEntryType.Information, 1413);

            // Log
            Log.AddText("Named pipe host opened.", true, [nameof(ServiceInitialisation)]);
        }
        catch (Exception ex)
        {
            EventLog.WriteEntry(EventLogs.FenrirexDCAService, "An error occurred opening the named pipes host. " + ex.Message, EventLogEntryType.Error,
                3402);
            Log.AddText($"Error opening pipe host. {ex}", true, [nameof(ServiceInitialisation)]);
        }

        // Background Timer
        Log.AddText("Scheduling work timer in 30 seconds ...", true, [nameof(ServiceInitialisation)]);
        // The timer is created even when the pipe host failed, so scheduled work still runs: due
        // after 30 seconds, then every _timerInterval.
        _timer = new Timer(ServiceBackgroundCallback, null, TimeSpan.FromSeconds(30), _timerInterval);
        Log.AddText("New timer created.", true, [nameof(ServiceInitialisation)]);

        Log.AddText("Service Initialisation Complete.", true, [nameof(ServiceInitialisation)]);
        Log.AddLineBlank();
    }

    #region Private Methods

    /// <summary>
    /// Runs on a timer thread. The directory and global-settings checks end the tick early on
    /// failure, while the later steps each have their own try, so a firewall failure does not block
    /// randomisation.
    /// </summary>
    private void ServiceBackgroundCallback(object state)
    {
        Log.AddHeader2(nameof(ServiceBackgroundCallback));

        // Fetched before any try block; GetApplicationLog throws ApplicationException when no
        // Application log is found.
        var appLog = GetApplicationLog(Log);

        GlobalSettings globalSettings = null;
        // Captured once, so the schedule check below compares against the time the tick began.
        var dateTimeNow = DateTime.Now;

        // Check provider type is declared in the registry
        try
        {
            Log.AddText("Checking provider has been configured.", true, [nameof(ServiceBackgroundCallback)]);
            // Nothing else in the tick runs until a directory type is configured; an exception
            // here also ends the tick.
            if (!Singleton.Instance().Connection.DirectoryConfigured())
            {
                Log.AddText("Directory type has not been configured. Exiting.", true, [nameof(ServiceBackgroundCallback)]);
                return;
            }
        }
        catch (Exception e)
        {
            Log.AddText("An error occurred checking provider type. " + Environment.NewLine + e, true, [nameof(ServiceBackgroundCallback)]);
            return;
        }

        // Get Uncached Global Settings
        try
        {
            Log.AddText("Getting a non-cached copy of global settings.", true, [nameof(ServiceBackgroundCallback)]);
            // Bypasses the cache, so settings saved since the previous tick, including
            // RandomiseAdPasswordLastRun, are seen on this one.
            globalSettings = Singleton.Instance().GetGlobalSettingsNoCache();
            if (globalSettings == null)
            {
                // A null result and an incomplete load both end the tick in the catch below, after
                // one Application log entry with id 3415.
                throw new ApplicationException("Global settings were not returned.");
            }

            Log.AddText($"Global settings loaded: {globalSettings.LoadedBasic}", true, [nameof(ServiceBackgroundCallback)]);
            if (!globalSettings.LoadedBasic)
            {
                throw new ApplicationException("Global settings were not loaded.");
            }
        }
        catch (Exception ex)
        {
            appLog.WriteEntry("Scheduled service tasks cannot run at this time. An error occurred loading global settings: " + ex.Message,
                EventLogEntryType.Error, 3415);
            Log.AddText($"Scheduled service tasks cannot run at this time. Error getting global settings: {ex}", true, [nameof(ServiceBackgroundCallback)]);
            Log.AddLineBlank();
            return;
        }

        // Refresh PasswordSecurityPolicy
        try
        {
            Log.AddText("Loading settings and resetting host state", true, [nameof(ServiceBackgroundCallback)]);
            // Replaces the static policy object on every tick, so code still holding the previous
            // reference keeps the previous values.
            PasswordSecurityPolicyValues = new PasswordSecurityPolicy(Log);
            PasswordSecurityPolicyValues.Load();

            // Signal hosted objects to reset state
            DCAgentChannel.Reset();

        }
        catch (Exception e)
        {
            Log.AddText($"Error resetting GPO and Host state: {e}", true, [nameof(ServiceBackgroundCallback)]);
            EventLog.WriteEntry(EventLogs.FenrirexDCAService, "Error resetting GPO state." + Environment.NewLine + e.Message,
                EventLogEntryType.Error, 3426);
        }

        // Configure Firewall Managed by Fenrirex DC Service
        try
        {

            // Built from the agent policy loaded at start and from the domain controller manager;
            // a failure is logged as event 3440 and the tick continues.
            var settings = DomainControllerAgentPolicyValues.ToAuthenticationServerManagerPolicy();
            var clusterManager = Singleton.Instance().GetDomainControllerManager();
            var authServerManager = new AuthenticationServerManager(settings, clusterManager);
            authServerManager.ConfigureFirewallEventLogFromFenrirexServers();
        }
        catch (Exception ex)
        {
            Log.AddText($"Error configuring the Windows Firewall: {ex}", true, [nameof(ServiceBackgroundCallback)]);
            EventLog.WriteEntry(EventLogs.FenrirexDCAService, "Error configuring the Windows Firewall." + Environment.NewLine + ex.Message,
                EventLogEntryType.Error, 3440);
        }

        // Directories with a schema version below 8 skip both the connection point and
        // randomisation on every tick.
        if (globalSettings.SchemaVersion >= 8)
        {
            // Check for first run, in this case after start up we don't perform any scheduled jobs.
            // This prevents the AD password being re-randomised on start up of the service.
            if (_firstRun)
            {
                // Only perform this once
                try
                {
                    // Attempted once per process, because _firstRun is cleared below whether or
                    // not this call succeeds.
                    Singleton.Instance().Connection.AddDCAgentServiceConnectionPoint();
                }
                catch (Exception ex)
                {
                    Log.AddText($"Error adding the service connection point. {ex}", true, [nameof(ServiceBackgroundCallback)]);
                }


                Log.AddText("Skipping scheduled tasks as the service has only just started.", true, [nameof(ServiceBackgroundCallback)]);
                _firstRun = false;
            }
            else
            {
                try
                {
                    // An empty PsmLicenceXML skips the whole randomisation block with no further
                    // log line.
                    Log.AddText("PSM licence exist: " + !string.IsNullOrEmpty(globalSettings.PsmLicenceXML), true, [nameof(ServiceBackgroundCallback)]);
                    if (!string.IsNullOrEmpty(globalSettings.PsmLicenceXML))
                    {
                        Log.AddText("RandomiseAdPasswordLastRun: " + globalSettings.RandomiseAdPasswordLastRun.ToString("F"), true,
                            [nameof(ServiceBackgroundCallback)]);
                        // A RandomiseAdPasswordLastRun equal to the fixed sentinel built here
                        // forces a run regardless of the period.
                        var runNow = DateTime.Compare(globalSettings.RandomiseAdPasswordLastRun, new DateTime(2000, 1, 1)) == 0;
                        Log.AddText("runNow: " + runNow, true, [nameof(ServiceBackgroundCallback)]);
                        Log.AddText("RandomiseAdPasswordPeriod: " + globalSettings.RandomiseAdPasswordPeriod, true,
                            [nameof(ServiceBackgroundCallback)]);

                        // Example: a last run at day D with a period of 30 gives D+30, and any
                        // tick at or after that time runs; a period of 0 or less never runs unless
                        // runNow is set.
                        var nextRandomisation = globalSettings.RandomiseAdPasswordLastRun.AddDays(globalSettings.RandomiseAdPasswordPeriod);
                        Log.AddText("Next Password Randomisation: " + nextRandomisation.ToString("F"), true, [nameof(ServiceBackgroundCallback)]);
                        if (runNow || (globalSettings.RandomiseAdPasswordPeriod > 0 && nextRandomisation <= dateTimeNow))
                        {
                            Log.AddText("Performing password randomisation check.", true, [nameof(ServiceBackgroundCallback)]);

                            // Only continue if the current DC hosts the PDC role

                            Log.AddText("Retrieving PDC Emulator status.", true, [nameof(ServiceBackgroundCallback)]);
                            // Item1 is the PDC emulator DC and Item2 says whether it is this
                            // machine, so in a domain with several agents only the PDC holder
                            // randomises.
                            var pdcEmulator = ActiveDirectoryTools.CurrentDomainControllerPdcEmulatorStatus();

                            Log.AddText("PDC emulator found with name: " + pdcEmulator.Item1.Name, true, [nameof(ServiceBackgroundCallback)]);
                            Log.AddText("Current DC running the PDC emulator role: " + pdcEmulator.Item2, true, [nameof(ServiceBackgroundCallback)]);
                            if (pdcEmulator.Item2)
                            {
                                Log.AddText("Randomising passwords for domain: " + pdcEmulator.Item1.Domain.Name, true, [nameof(ServiceBackgroundCallback)]);
                                RandomiseUserPasswords(pdcEmulator.Item1.Domain.Name);

                                // Set next execution
                                Log.AddText("Updating next password randomisation run date.", true, [nameof(ServiceBackgroundCallback)]);
                                // Stamps the time after randomising rather than dateTimeNow; a DC
                                // that is not the PDC leaves the date unchanged and checks again
                                // on its next tick.
                                globalSettings.RandomiseAdPasswordLastRun = DateTime.Now;
                                globalSettings.SaveBasic();
                            }
                            else
                            {
                                Log.AddText("Current DC is not running the PDC emulator role.", true, [nameof(ServiceBackgroundCallback)]);
                            }
                        }
                        else
                        {
                            Log.AddText("Password randomisation is not configured or scheduled to run yet.", true, [nameof(ServiceBackgroundCallback)]);
                        }
                    }
                }
                catch (Exception ex)
                {
                    EventLog.WriteEntry(EventLogs.FenrirexDCAService, "An error occurred during password randomisation." + Environment.NewLine + ex.Message,
                        EventLogEntryType.Error, 3407);
                    Log.AddText($"An error occurred in the Randomise Password Timer. {ex}", true, [nameof(ServiceBackgroundCallback)]);
                }
            }
        }
        else
        {
            Log.AddText("Skipping Password randomisation as this feature is not available with a legacy directory",
                true, [nameof(ServiceBackgroundCallback)]);
        }

        Log.AddText("Completed ServiceBackgroundCallback.", true, [nameof(ServiceBackgroundCallback)]);
        Log.AddLineBlank();
    }

    private EventLog GetApplicationLog(Logfile log)
    {
        log.AddHeader2(nameof(GetApplicationLog));
        try
        {
            // Scans every log and returns the first whose Log name is exactly "Application",
            // setting its Source so that WriteEntry on the result writes as the service source; no
            // match, or an enumeration error, throws ApplicationException.
            var listEventLogs = EventLog.GetEventLogs();

            foreach (var listEventLog in listEventLogs)
            {
                log.AddText($"Checking log {listEventLog.Log} with display name {listEventLog.LogDisplayName}.", true, [nameof(GetApplicationLog)]);
                if (listEventLog.Log == "Application")
                {
                    listEventLog.Source = EventLogs.FenrirexDCAService;
                    log.AddText($"Returning log {listEventLog.Log} with display name {listEventLog.LogDisplayName} and source {listEventLog.Source}.",
                        true, [nameof(GetApplicationLog)]);
                    log.AddLineBlank();
                    return listEventLog;
                }
            }
        }
        catch (Exception ex)
        {
            log.AddText($"The Application Event log could not be found due to an unexpected exception. {Environment.NewLine}{ex}", true,
                [nameof(GetApplicationLog)]);
            log.AddLineBlank();
            throw new ApplicationException("The Application Event log could not be found due to an unexpected exception. " + ex.Message, ex);
        }

        log.AddText("The Application Event log could not be found.", true, [nameof(GetApplicationLog)]);
        log.AddLineBlank();
        throw new ApplicationException("The Application Event log could not be found.");
    }

    public static void InitialiseProcess()
    {
        // Runs only while Log is null, so repeated calls in one process reuse the first Singleton
        // and log file.
        if (Log == null)
        {
            var processSettings = new ProcessSettings(ProcessType.DCAPService);

            // force the inclusion of the fqdn of this DC in the service ProcessSettings to reduce amount of start up code to run.
            // The agent will only act to service local requests and always call DCA on the local machine.
            var fullyQualifiedDomainName = ActiveDirectoryTools.GetComputerFQDN();
            // Ensures this DC's FQDN is in DomainDCs without duplicates: [A] with local B becomes
            // [A, B], [A, B] stays unchanged, and null becomes [B].
            if (processSettings.DomainDCs == null)
            {
                processSettings.DomainDCs = new[] { fullyQualifiedDomainName };
            }
            else
            {
                var serverList = new List<string>();
                serverList.AddRange(processSettings.DomainDCs);
                if (!serverList.Contains(fullyQualifiedDomainName))
                {
                    serverList.Add(fullyQualifiedDomainName);
                    processSettings.DomainDCs = serverList.ToArray();
                }
                else
                {
                    processSettings.DomainDCs = processSettings.DomainDCs;
                }
            }

            // Singleton must be initialised before GetLogfile is called, because the log file is
            // obtained from the singleton instance.
            Singleton.Initialise(processSettings);
            Log = Singleton.Instance().GetLogfile(LogfileName);
            Log.SafeLog = true;
            Log.AddHeader1(EventLogs.FenrirexDCAService);
            Log.AddLineBlank();
        }
    }

    private void RandomiseUserPasswords(string domainName)
    {
        Log.AddHeader2(nameof(RandomiseUserPasswords));

        try
        {
            // Returns a two-dimensional table with one row per user; column 5 is passed to the
            // User constructor and column 0 appears in error messages.
            var usersTable = Singleton.Instance().Connection.GetUsersTable(domainName, AbstractConnection.Products.Password);
            var rows = usersTable.GetLength(0);

            // Each row has its own try, so a failing user is reported as event 3829 and the loop
            // moves on; an empty table does no work.
            for (var i = 0; i <= rows - 1; i++)
            {
                try
                {
                    Log.AddText("Loadedin user: " + usersTable[i, 5], true, [nameof(RandomiseUserPasswords)]);
                    var obj = new User(usersTable[i, 5]);

                    obj.LoadBasic();
                    Log.AddText($"LoadedBasic: {obj.LoadedBasic}", true, [nameof(RandomiseUserPasswords)]);
                    // Users that fail to load are skipped, leaving only the LoadedBasic log line;
                    // only users with RandomiseAdPassword set receive a new password.
                    if (obj.LoadedBasic)
                    {
                        try
                        {
                            Log.AddText("Randomise password for user " + obj.AccountName + ": " + obj.RandomiseAdPassword, true,
                                [nameof(RandomiseUserPasswords)]);
                            if (obj.RandomiseAdPassword)
                            {
                                Log.AddText("Generating randomised password for user: " + obj.AccountName, true, [nameof(RandomiseUserPasswords)]);
                                // Each user gets a separately generated password; a failure here
                                // is reported as event 3405 and does not stop the loop.
                                obj.ResetAdPassword(SymmetricCrypto.CreateRandomPassword(), true, true);
                                Log.AddLineBlank();
                                Log.AddText("A new randomised password was set for user: " + obj.AccountName, true, [nameof(RandomiseUserPasswords)]);
                            }
                        }
                        catch (Exception ex)
                        {
                            Log.AddText($"An unexpected error occurred modifying a user. {ex}", true, [nameof(RandomiseUserPasswords)]);
                            EventLog.WriteEntry(EventLogs.FenrirexDCAService,
                                $"An unexpected error occurred modifying the user {obj}. {ex.Message}",
                                EventLogEntryType.Error, 3405);
                        }
                    }
                }

                catch (Exception ex)
                {
                    EventLog.WriteEntry(EventLogs.FenrirexDCAService,
                        $"An error occurred modifying user {usersTable[i, 0]} during a user task in domain {domainName}.{Environment.NewLine}{ex.Message}",
                        EventLogEntryType.Error, 3829);
                }
            }
        }
        catch (Exception ex)
        {
            // Reached when the users table cannot be fetched, so no user is changed on this run,
            // yet the caller still updates RandomiseAdPasswordLastRun afterwards because this
            // method swallows the exception.
            EventLog.WriteEntry(EventLogs.FenrirexDCAService,
                $"An error occurred retrieving users for a user task in domain {domainName}.{Environment.NewLine}{ex.Message}",
                EventLogEntryType.Error, 3830);
        }
    }

    #endregion
}
