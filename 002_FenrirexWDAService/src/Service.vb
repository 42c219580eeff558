' Runs the desktop agent as a hosted Windows service. Its work happens on named pipe hosts and
' timers rather than in ExecuteAsync, which returns at once. The constructor sets up the process
' singleton and the shared Log. StartAsync then calls Initialise, StartServiceHost and
' StartServiceTimer in that order, and StopAsync disposes the timers and closes the pipe hosts.
' Initialise loads _desktopLoginAgentPolicy, which both safe-mode registry methods and the timer
' setup read, so it must run before them. Each pipe host opens only when its credential provider
' is registered, and each timer exists only when the policy enables it.
Imports Fenrirex.WDA.Directory
Imports Microsoft.Win32
Imports ServiceWire.NamedPipes
Imports System.Threading
Imports System.Diagnostics

Public Class Service
    Inherits Microsoft.Extensions.Hosting.BackgroundService

    Public Const ServiceName = "Fenrirex Windows Desktop Agent"
    Public Const ProductName = "Fenrirex Windows Desktop Agent"

    ''' <summary>
    ''' Shared by every method here and assigned in InitialiseProcess, which the constructor calls
    ''' before anything logs.
    ''' </summary>
    Public Shared Log As Logfile

    ''' <summary>
    ''' Both pipe host fields stay Nothing unless StartServiceHost finds the matching credential
    ''' provider registered, which is why StopAsync uses null-conditional calls.
    ''' </summary>
    Private _desktopLoginAgentNamedPipeHost As NpHost = Nothing
    Private _desktopLoginAgentChannel As DesktopLoginAgentChannel = Nothing
    ''' <summary>
    ''' Each timer is created only when its policy schedule allows it; otherwise it stays Nothing.
    ''' </summary>
    Private _syncTimer As Timer
    Private _gpoTimer As Timer

    ''' <summary>
    ''' Assigned once in Initialise from the directory singleton. The timer schedules and both
    ''' safe-mode methods read it.
    ''' </summary>
    Private _desktopLoginAgentPolicy As DesktopLoginAgentPolicy
    Private _desktopFido2NamedPipeHost As NpHost = Nothing
    Private _desktopFido2Channel As IWindowsServiceFido2Channel = Nothing

    Public Sub New()
        ' InitialiseProcess must come first because it assigns Service.Log, which the rest of
        ' startup writes to.
        InitialiseProcess()
        WDA.Directory.Common.InitialiseLog()
    End Sub

    Protected Overrides Function ExecuteAsync(stoppingToken As CancellationToken) As Task

        ' The service's work is driven by the pipe hosts and timers set up in StartAsync, so
        ' returning a completed task doesn't stop it.
        Return Task.CompletedTask
    End Function

    Public Overrides Function StartAsync(cancellationToken As CancellationToken) As Task
        Service.Log.AddText($"{Service.ProductName} Service is STARTING.", True, "StartAsync")

        Service.Log.AddText("Calling SetGregorianCalendar", True, "StartAsync")
        Calendar.SetGregorianCalendar(Service.Log)

        ' Initialise must run before StartServiceTimer, which reads _desktopLoginAgentPolicy.
        Initialise()
        StartServiceHost()
        StartServiceTimer()

        Service.Log.AddText($"{Service.ProductName} Service has STARTED.", True, "StartAsync")
        ' The base BackgroundService start calls ExecuteAsync, which returns immediately.
        Return MyBase.StartAsync(cancellationToken)
    End Function

    Public Overrides Function StopAsync(cancellationToken As CancellationToken) As Task
        Service.Log.AddHeader2("OnStop")

        Try
            ' Timers are disposed before the pipes close, so no new sync or GPO tick is scheduled
            ' during shutdown. The null-conditional calls cover timers and hosts that were never
            ' created.
            _syncTimer?.Dispose()
            _gpoTimer?.Dispose()
            _desktopLoginAgentNamedPipeHost?.Close()
            _desktopFido2NamedPipeHost?.Close()
            Service.Log.AddText($"{Service.ProductName} Service has STOPPED.", True, "StopAsync")
        catch ex As Exception
            Service.Log.AddText($"Error stopping service: {ex.Message}", True, "StopAsync")
        End Try

        Return MyBase.StopAsync(cancellationToken)
    End Function

    ''' <summary>
    ''' Sets up the event log source, loads the group policy values and applies the safe mode settings.
    ''' </summary>
    Public Sub Initialise()
        Try
            Service.Log.AddHeader1("Initialise")

            ' ProductName holds the same text as Program's DisplayName, so this source normally
            ' already exists from Main, and the check keeps creation to a single time.
            If Not EventLog.SourceExists(Service.ProductName) Then
                Eventlog.CreateEventSource(Service.ProductName, "Application")
            End If
        Catch ex As Exception
            Eventlog.WriteEntry(Service.ProductName, $"Error initialising window service logging.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 3554)
            Service.Log.AddText($"Error initialising window service logging. {ex.ToString}", True, "Initialise")
        End Try

        Service.Log.AddText("Getting shared GPO settings from Singleton.", True, "Initialise")
        ' This call sits outside any Try, so a failure while loading the policy propagates out of
        ' Initialise and StartAsync, and the pipe hosts and timers are never started.
        _desktopLoginAgentPolicy = WDA.Directory.Singleton.Instance().GetDesktopLoginAgentPolicyValues

        Try
            'Enable services in safe mode
            Service.Log.AddText($"Calling SetEnableOTPinSafeMode.", True, "Initialise")
            ' Both safe-mode steps share one Try, but each also catches its own registry errors,
            ' so the second still runs when the first fails to write.
            SetEnableOTPinSafeMode()
            Service.Log.AddText($"Calling SetCredentialProviderInSafeMode.", True, "Initialise")
            SetCredentialProviderInSafeMode()
        Catch ex As Exception
            Service.Log.AddText($"Error loading group policy. {ex} ", True, "Initialise")
            EventLog.WriteEntry(Service.ProductName, $"Error loading group policy.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 3555)
        End Try
    End Sub

    ' <summary>
    ' Invoked when the service is started by the SCM.
    ' Used to start up the named pipe host for the service allowing comms with the local OTP provider
    ' </summary>
    Private Sub StartServiceHost()
        Service.Log.AddHeader2("StartServiceHost")
        Try
            ' Both hosts share one Try, so an exception while setting up the first skips the
            ' second entirely.
            If Common.IsCredentialProviderRegistered(Common.FenrirexCredentialProviderRegistryKeyName) Then
                Service.Log.AddText("Configuring Desktop login agent named pipe hosts.", True, "StartServiceHost")
                _desktopLoginAgentChannel = New DesktopLoginAgentChannel
                ' Clients must connect with this exact pipe name, so renaming it breaks them.
                ' AddService exposes the channel object under the interface type, and Open starts
                ' listening.
                _desktopLoginAgentNamedPipeHost = New NpHost("/Fenrirex/Service/DesktopLoginAgentChannel")
                _desktopLoginAgentNamedPipeHost.AddService(Of IFenrirexWinDLA)(_desktopLoginAgentChannel)
                _desktopLoginAgentNamedPipeHost.Open()
            Else
                Service.Log.AddText("Fenrirex credential provider not registered. Named pipe will not be opened.", True, "StartServiceHost")
            End If

            If Common.IsCredentialProviderRegistered(Common.FidoCredentialProviderRegistryKeyName) Then
                Service.Log.AddText("Configuring Desktop Fido channel named pipe hosts.", True, "StartServiceHost")
                _desktopFido2Channel = New Fido2Channel
                _desktopFido2NamedPipeHost = New NpHost("/Fenrirex/Service/DesktopFido2Channel")
                _desktopFido2NamedPipeHost.AddService(Of IWindowsServiceFido2Channel)(_desktopFido2Channel)
                _desktopFido2NamedPipeHost.Open()
            Else
                Service.Log.AddText("Desktop Fido credential provider not registered. Named pipe will not be opened.", True, "StartServiceHost")
            End If

            ' Logged even when neither host was opened.
            Service.Log.AddText("Named pipe hosts configured successfully.", True, "StartServiceHost")
        Catch ex As Exception
            Service.Log.AddText($"ERROR: Creating ServiceHost Pipe. {ex.ToString}", True, "StartServiceHost")
            EventLog.WriteEntry(Service.ProductName, $"Error creating service namedpipe host via servicewire.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 3558)
        End Try
    End Sub


    ''' <summary>
    ''' Sets up the directory sync and group policy refresh timers.
    ''' </summary>
    Private Sub StartServiceTimer()
        Service.Log.AddHeader2("StartServiceTimer")
        Try

            'Setup timer for directory sync to local store for offline logons
            Dim timerCallback = New TimerCallback(AddressOf OnDirectorySyncTimedEvent)

            ' We'll disable the timer if the schedule is to be turned off (zero) or if Offline Logons are disabled
            If _desktopLoginAgentPolicy.OfflineADsyncSchedule <> 0 And _desktopLoginAgentPolicy.DisableOfflineLogons = False Then
                Service.Log.AddText("Creating Directory Sync timer on schedule: " & _desktopLoginAgentPolicy.OfflineADsyncSchedule.ToString & " hours", True, "StartServiceTimer")
                ' Due time 0 runs the first sync at once. The period converts hours to
                ' milliseconds, so a schedule of 24 gives 24 × 3,600,000 = 86,400,000 ms.
                ' System.Threading.Timer callbacks run on thread-pool threads and can overlap if a
                ' sync outlasts the period.
                _syncTimer = New Timer(timerCallback, Nothing, 0, _desktopLoginAgentPolicy.OfflineADsyncSchedule * 60 * 60 * 1000)
            Else
                Service.Log.AddText("Offline Directory Synchronisation is turned off through GPO", True, "StartServiceTimer")
            End If

            'Setup timer for GPO update
            timerCallback = New TimerCallback(AddressOf OnGPOSyncTimedEvent)
            ' We'll disable the timer if the schedule is to be turned off 
            If _desktopLoginAgentPolicy.GroupPolicyRefreshTime.TotalMinutes <> 0 Then


                Service.Log.AddText("Creating GPO Policy Refresh Time Sync timer on schedule: " & _desktopLoginAgentPolicy.GroupPolicyRefreshTime.TotalMinutes & " minutes", True, "StartServiceTimer")
                ' Reusing timerCallback is fine because the sync timer already holds its own
                ' delegate. The refresh TimeSpan is both due time and period, so unlike the sync
                ' timer the first GPO tick waits a full interval: for 90 minutes, ticks come at
                ' 90, 180, 270 minutes and so on.
                _gpoTimer = New Timer(timerCallback, Nothing,
                                      _desktopLoginAgentPolicy.GroupPolicyRefreshTime, _desktopLoginAgentPolicy.GroupPolicyRefreshTime)
            Else
                Service.Log.AddText("GPO Policy Refresh is turned off through GPO", True, "StartServiceTimer")
            End If

            'Initialise global settings cache
            Service.Log.AddText("Load global settings into the singleton.", True, "StartServiceTimer")
            ' This call is inside the same Try as the timers, so an exception while creating a
            ' timer also skips loading the global settings.
            WDA.Directory.Singleton.Instance().GetGlobalSettings()


        Catch ex As Exception
            Service.Log.AddText($"ERROR: Setup timer callbacks. {ex}", True, "StartServiceTimer")
            EventLog.WriteEntry(Service.ProductName, $"Error setting up timer callbacks.{vbCrLf}{ex.Message}", EventLogEntryType.Error, 3559)
        End Try
    End Sub
    ''' <summary>
    '''  Invoked when the timer for directory sync has elapsed, update the user and Global Settings cache
    ''' </summary>
    Private Sub OnDirectorySyncTimedEvent(state As Object)
        ' Each callback catches all exceptions, since an unhandled exception on a timer thread
        ' would end the service process.
        Try
            Service.Log.AddHeader2("OnDirectorySyncTimedEvent")

            Service.Log.AddText("Syncing User database.", True, "OnDirectorySyncTimedEvent")
            Dim dlaUser = New DLAUser
            Service.Log.AddText("Loading User database for all users.", True, "OnDirectorySyncTimedEvent")
            ' A fresh DLAUser is created on each tick and dropped after Load returns.
            dlaUser.Load()
            Service.Log.AddText("User databases synced.", True, "OnDirectorySyncTimedEvent")

            EventLog.WriteEntry(Service.ProductName, "User and Global Cache synchronisation operation completed.", EventLogEntryType.Information, 1554)

        Catch ex As Exception
            Service.Log.AddText("An unexpected error occurred updating User and Global settings cache. " & ex.ToString, True, "OnDirectorySyncTimedEvent")
            EventLog.WriteEntry(Service.ProductName, $"An unexpected error occurred syncronising global settings and user cache.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 3551)
        End Try
    End Sub
    ''' <summary>
    ''' Invoked by the timer for group policy definitions to be updated, flags the Group Policy settings for resync.
    ''' </summary>
    Private Sub OnGPOSyncTimedEvent(state As Object)
        Try
            Service.Log.AddHeader2("OnGPOSyncTimedEvent")

            Service.Log.AddText("Calling ProcessGPO in Directory Singleton", True, "OnGPOSyncTimedEvent")
            ' Only ProcessGPO is called here. This method doesn't re-read
            ' _desktopLoginAgentPolicy, rebuild the timers or redo the safe-mode registry writes.
            WDA.Directory.Singleton.Instance.ProcessGPO()


            EventLog.WriteEntry(Service.ProductName, "Group Policy settings were flagged for resync.", EventLogEntryType.Information, 1559)
        Catch ex As Exception
            Service.Log.AddText("An unexpected error occurred updating GPOSyncTimedEvent." & ex.ToString, True, "OnGPOSyncTimedEvent")
            EventLog.WriteEntry(Service.ProductName, $"Unexpected error during GPO sync.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 3560)
        End Try
    End Sub

    ''' <summary>
    ''' Register Fenrirex Credential Provider with Windows Safeboot mode
    ''' </summary>
    Private Sub SetCredentialProviderInSafeMode()
        Service.Log.AddHeader2("SetCredentialProviderInSafeMode")

        ' The trailing backslash lets the key name be appended directly; both paths are relative
        ' to HKEY_LOCAL_MACHINE.
        Dim minReg As String = "System\CurrentControlSet\Control\Safeboot\Minimal\"
        Dim nwReg As String = "System\CurrentControlSet\Control\Safeboot\Network\"

        Service.Log.AddText($"EnableOTPinSafeMode: {_desktopLoginAgentPolicy.EnableOTPinSafeMode}", True, "SetCredentialProviderInSafeMode")

        ' A key under SafeBoot\Minimal or SafeBoot\Network whose default value is "Service" lets
        ' Windows start that entry in the matching safe mode. The other branch removes both keys.
        If _desktopLoginAgentPolicy.EnableOTPinSafeMode Then
            'Detected to the OTP service needs to run under Safeboot.  Add registry entries
            Try
                Service.Log.AddText("Creating Fenrirex Credential Provider in SafeBoot", True, "SetCredentialProviderInSafeMode")
                ' CreateSubKey opens the key if it already exists, so repeated starts don't fail.
                ' The returned handle is disposed at once because only the key's existence matters
                ' here.
                Microsoft.Win32.Registry.LocalMachine.CreateSubKey($"{minReg}Fenrirex Credential Provider")?.Dispose()
                Microsoft.Win32.Registry.LocalMachine.CreateSubKey($"{nwReg}Fenrirex Credential Provider")?.Dispose()

                ' An empty value name writes the key's default value.
                Microsoft.Win32.Registry.SetValue($"HKEY_LOCAL_MACHINE\{minReg}Fenrirex Credential Provider", "", "Service")
                Microsoft.Win32.Registry.SetValue($"HKEY_LOCAL_MACHINE\{nwReg}Fenrirex Credential Provider", "", "Service")
                Service.Log.AddText("Creating Fenrirex Credential Provider in SafeBoot complete", True, "SetCredentialProviderInSafeMode")
            Catch ex As Exception
                Service.Log.AddText($"Error removing Fenrirex Credential Provider registry key: {ex.Message}", True, "SetCredentialProviderInSafeMode")
            End Try
        Else
            'Remove creds and Service key from Safeboot list
            Try
                Service.Log.AddText("Deleting Fenrirex Credential Provider from SafeBoot Min", True, "SetCredentialProviderInSafeMode")
                ' DeleteSubKey throws when the key is absent, so each deletion has its own Try and
                ' the Network key is still attempted after the Minimal one fails.
                Microsoft.Win32.Registry.LocalMachine.DeleteSubKey($"{minReg}Fenrirex Credential Provider")
            Catch ex As Exception
                ' Both outcomes are only logged; nothing is rethrown.
                If Err.Number = 5 Then
                    Service.Log.AddText("Fenrirex Credential Provider SafeBoot Min registry key has already been removed.", True, "SetCredentialProviderInSafeMode")
                Else
                    Service.Log.AddText($"Error removing Fenrirex Credential Provider SafeBoot Min registry key: {ex.Message}", True, "SetCredentialProviderInSafeMode")
                End If
            End Try

            Try
                Service.Log.AddText("Deleting Fenrirex Credential Provider from SafeBoot Network", True, "SetCredentialProviderInSafeMode")
                Microsoft.Win32.Registry.LocalMachine.DeleteSubKey($"{nwReg}Fenrirex Credential Provider")
            Catch ex As Exception
                If Err.Number = 5 Then
                    Service.Log.AddText("Fenrirex Credential Provider SafeBoot Network registry key has already been removed.", True, "SetCredentialProviderInSafeMode")
                Else
                    Service.Log.AddText($"Error removing Fenrirex Credential Provider SafeBoot Network registry key: {ex.Message}", True, "SetCredentialProviderInSafeMode")
                End If
            End Try

            Service.Log.AddText("Deleting Fenrirex Credential Provider from SafeBoot complete.", True, "SetCredentialProviderInSafeMode")

        End If
    End Sub

    ''' <summary>
    ''' Register EnableOTPinSafeMode key used by the password filter
    ''' </summary>
    Private Sub SetEnableOTPinSafeMode()
        Service.Log.AddHeader2("SetEnableOTPinSafeMode")

        Try
            ' ProhibitFallbacks is written whenever this runs: 1 when the policy's
            ' EnableOTPinSafeMode is on and 0 otherwise. Turning the policy off therefore resets
            ' the value rather than leaving an earlier 1 in place.
            Dim regEnableOTPinSafeMode As New Fenrirex.Registry("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers")
            Service.Log.AddText("EnableOTPinSafeMode: " & _desktopLoginAgentPolicy.EnableOTPinSafeMode.ToString, True, "SetEnableOTPinSafeMode")
            If _desktopLoginAgentPolicy.EnableOTPinSafeMode Then
                Service.Log.AddText("Setting ProhibitFallbacks to 1", True, "SetEnableOTPinSafeMode")
                regEnableOTPinSafeMode.SetValue("ProhibitFallbacks", 1)
                Service.Log.AddText("Setting ProhibitFallbacks to 1 complete", True, "SetEnableOTPinSafeMode")
            Else
                Service.Log.AddText("Setting ProhibitFallbacks to 0", True, "SetEnableOTPinSafeMode")
                regEnableOTPinSafeMode.SetValue("ProhibitFallbacks", 0)
                Service.Log.AddText("Setting ProhibitFallbacks to 0 complete", True, "SetEnableOTPinSafeMode")
            End If
        Catch ex As Exception
            Service.Log.AddText("Error creating ProhibitFallbacks registry key: " & ex.Message, True, "SetEnableOTPinSafeMode")
        End Try
    End Sub

    Public Shared Sub InitialiseProcess()

        ' Core.Singleton is initialised for a Service process type before its Instance is asked
        ' for the log file, so these two calls must stay in this order.
        Core.Singleton.Initialise(New Core.ProcessSettings(Core.ProcessType.Service))

        ' Session variables
        Service.Log = Core.Singleton.Instance.GetLogfile("WDAService-{0}", False)


    End Sub

End Class
