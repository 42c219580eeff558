Imports Fenrirex.Core
Imports Fenrirex.WinDLA.Directory
Imports System.ServiceModel
Imports System.Reflection
Imports System.ServiceProcess
Imports System.Configuration
Imports System.Configuration.Install
Imports System.Threading


''' <summary>
''' Windows service that, on start, logs its setup, applies the safe-mode registry policy, hosts a
''' WCF endpoint on loopback TCP and schedules directory and policy refresh timers. OnStop tears
''' these down again. The constructor must run first because every method writes through the shared
''' Log it creates.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Serves as the ServiceName, the event log source that Initialise registers, and the source of
    ''' every event log entry, so changing it changes all three.
    ''' </summary>
    Public Const ProductName As String = "Fenrirex Windows Desktop Logon Agent"
    ''' <summary>
    ''' Assigned in InitialiseProcess from the constructor, so it is set before OnStart or any timer
    ''' callback writes to it.
    ''' </summary>
    Public Shared Log As Logfile
    Public Shared DPIScalePercentage As Integer = 18

#Region "Attributes"
    Private _serviceHostFenrirex As System.ServiceModel.ServiceHost = Nothing
    ''' <summary>
    ''' The timer fields keep references to the running timers so they are not garbage collected,
    ''' and give OnStop something to dispose.
    ''' </summary>
    Private _syncTimer As System.Threading.Timer
    Private _gpoTimer As System.Threading.Timer
    ''' <summary>
    ''' Loaded once in Initialise and read by StartServiceTimer and both safe-mode methods, so
    ''' Initialise must run before them.
    ''' </summary>
    Private _desktopLoginAgentPolicy As Fenrirex.WinDLA.Directory.DesktopLoginAgentPolicy
#End Region

#Region "Constructor"
    ''' <summary>
    ''' InitialiseProcess must come before Directory.Common.InitialiseLog because it sets up the
    ''' process singleton and Log. The Directory log is what StartServiceTimer writes to before
    ''' loading global settings.
    ''' </summary>
    Sub New()
        MyBase.New()
        InitializeComponent()
        InitialiseProcess()
        Directory.Common.InitialiseLog()
    End Sub
#End Region

#Region "OnStart/OnStop"

    ''' <summary>
    ''' Called on startup of service.
    ''' Initialises service logging etc.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)

        Log.AddText("Fenrirex Windows Desktop Logon Agent Service is STARTING.", True)

        MyBase.OnStart(args)

        Log.AddText("Calling SetGregorianCalendar", True)
        ' Runs before Initialise and receives the service log, so its output lands in the same
        ' file as the startup steps.
        Calendar.SetGregorianCalendar(Log)

        ' Must precede StartServiceTimer, whose intervals come from the policy loaded here. A
        ' failure inside Initialise while fetching the policy is not caught and leaves OnStart
        ' without starting the host or timers.
        Initialise()

        'Start service host 
        StartServiceHost()

        'Start service timer
        StartServiceTimer()

        Log.AddText("Fenrirex Windows Desktop Logon Agent Service has STARTED.", True)

    End Sub

    ''' <summary>
    ''' Called on stop of service.
    ''' </summary>
    Protected Overrides Sub OnStop()

        Log.AddHeader2("OnStop")

        Try
            Log.AddText("Fenrirex Windows Desktop Logon Agent Service is STOPPING.", True)

            ' Timers are disposed first so no further callbacks are scheduled while the host is
            ' torn down. Setting each field to Nothing makes a second OnStop skip it.
            If _syncTimer IsNot Nothing Then
                _syncTimer.Dispose()
                _syncTimer = Nothing
            End If

            If _gpoTimer IsNot Nothing Then
                _gpoTimer.Dispose()
                _gpoTimer = Nothing
            End If

            If _serviceHostFenrirex IsNot Nothing Then
                ' Close fails if the host is faulted or never opened, for example after a failed
                ' StartServiceHost. Abort then releases it without a graceful shutdown.
                Try
                    _serviceHostFenrirex.Close()
                Catch
                    _serviceHostFenrirex.Abort()
                End Try
                _serviceHostFenrirex = Nothing
            End If

            MyBase.OnStop()

            Log.AddText("Fenrirex Windows Desktop Logon Agent Service has STOPPED.", True)
        Catch ex As Exception
            ' An exception here skips every later teardown step, including MyBase.OnStop.
            Log.AddText("Error stopping service: " & ex.Message, True)
        End Try

        Log.AddLineBlank()

    End Sub

#End Region

#Region "Global Server VAR"
    Public Sub Initialise()

        'Get Logging setup
        Try

            Log.AddHeader1("Initialise")

            ' Creating an event source needs administrative rights. A failure is caught below,
            ' logged, and Initialise carries on with loading the policy.
            With EventLog
                .BeginInit()
                If Not System.Diagnostics.EventLog.SourceExists(ProductName) Then
                    System.Diagnostics.EventLog.CreateEventSource(ProductName, "Application")
                End If
                .EndInit()
            End With

            Dim appVersion As String = String.Empty

            ' The assembly name is only looked up when logging is enabled. Otherwise appVersion
            ' stays empty in the logged line.
            If Log.Enabled Then
                Try
                    ''Get the version of the currently executing code.
                    appVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().FullName
                Catch
                    appVersion = "v4.0.x"
                End Try
            End If
            Log.AddText("appVersion: " & appVersion, True)
            Log.AddText("Product Name: " & ProductName, True)
            Log.AddText("OS Version: " & System.Environment.OSVersion.VersionString, True)

        Catch ex As Exception
            System.Diagnostics.EventLog.WriteEntry(ProductName, "Error initialising window service logging." & System.Environment.NewLine & ex.Message, EventLogEntryType.Error, 3554)
            Log.AddText("ERROR: Initialising window service logging. " & ex.ToString, True)
        End Try

        'Set public properties
        Log.AddText("Getting shared GPO settings from Singleton.", True)
        ' This call is outside any Try, so an exception propagates to OnStart.
        _desktopLoginAgentPolicy = Directory.Singleton.Instance().GetDesktopLoginAgentPolicyValues()

        'Load GPOs
        Try
            ' Both calls read _desktopLoginAgentPolicy. They catch their own registry errors, so
            ' this outer handler sees only failures outside those inner blocks.
            Log.AddText("Calling SetEnableOTPinSafeMode.", True)
            SetEnableOTPinSafeMode()

            Log.AddText("Calling SetCredentialProviderInSafeMode.", True)
            SetCredentialProviderInSafeMode()
        Catch ex As Exception

            Log.AddText("ERROR: Load group policy. " & ex.ToString, True)
            System.Diagnostics.EventLog.WriteEntry(ProductName, "Error loading group policy." & System.Environment.NewLine & ex.Message, EventLogEntryType.Error, 3555)
        End Try

        Log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Starts the service host (on net.tcp to loopback: Mono has no working WCF named pipes)
    ''' </summary>
    Private Sub StartServiceHost()
        Log.AddHeader2("StartServiceHost")

        'Start windows service
        Try

            Log.AddText("Creating ServiceHost Pipe", True)
            ' The URI has no port, so the net.tcp default port 808 applies. The endpoint address
            ' below sits under this base address.
            Dim uriList As Uri() = {New Uri("net.tcp://127.0.0.1/FenrirexWinDLA")}
            _serviceHostFenrirex = New System.ServiceModel.ServiceHost(GetType(DesktopLoginAgentHost), uriList)
            Log.AddText("New ServiceHost declared", True)

            Dim Binding As System.ServiceModel.NetTcpBinding = GetNamedPipeBinding()
            Log.AddText("ServiceHost bindings completed", True)

            _serviceHostFenrirex.AddServiceEndpoint(GetType(IFenrirexWinDLA), Binding, "net.tcp://127.0.0.1/FenrirexWinDLA/AgentService")
            Log.AddText("ServiceHost Endpoint created. Calling Open", True)

            ' Open binds the listener. If anything before or during it throws, the failure is
            ' logged and the service keeps running without a host.
            _serviceHostFenrirex.Open()

            ' CStr on the CommunicationState enum yields its number, so an opened host logs
            ' "State: 2".
            Log.AddText("ServiceHost opened successfully. State: " & CStr(_serviceHostFenrirex.State), True)

        Catch ex As Exception
            Log.AddText("ERROR: Creating ServiceHost Pipe. " & ex.ToString, True)
            System.Diagnostics.EventLog.WriteEntry(ProductName, "Error creating service namedpipe host." & System.Environment.NewLine & ex.Message, EventLogEntryType.Error, 3558)
        End Try

    End Sub

    Private Sub StartServiceTimer()
        Log.AddHeader2("StartServiceTimer")

        Try

            Dim callback As New TimerCallback(AddressOf OnDirectorySyncTimedEvent)

            ' A due time of 0 runs the first sync immediately. After that it repeats every
            ' schedule hours in milliseconds, for example 4 hours gives 4*60*60*1000 = 14,400,000
            ' ms. A schedule of 0 or offline logons disabled means no timer.
            If _desktopLoginAgentPolicy.OfflineADsyncSchedule <> 0 And _desktopLoginAgentPolicy.DisableOfflineLogons = False Then
                Log.AddText("Creating Directory Sync timer on schedule: " & _desktopLoginAgentPolicy.OfflineADsyncSchedule.ToString & " hours", True)
                _syncTimer = New System.Threading.Timer(callback, Nothing, 0, _desktopLoginAgentPolicy.OfflineADsyncSchedule * 60 * 60 * 1000)
            Else
                Log.AddText("Offline Directory Synchronisation is turned off through GPO", True)
            End If


            Dim gposynctimercallback As New TimerCallback(AddressOf OnGPOSyncTimedEvent)

            If _desktopLoginAgentPolicy.GroupPolicyRefreshTime.TotalMinutes <> 0 Then
                Log.AddText("Creating GPO Policy Refresh Time Sync timer on schedule: " & _desktopLoginAgentPolicy.GroupPolicyRefreshTime.TotalMinutes & " minutes", True)
                ' This overload takes TimeSpans, so the first refresh happens one full interval
                ' after start rather than immediately. For example, 90 minutes first fires at 90
                ' minutes.
                _gpoTimer = New System.Threading.Timer(gposynctimercallback, Nothing, _desktopLoginAgentPolicy.GroupPolicyRefreshTime, _desktopLoginAgentPolicy.GroupPolicyRefreshTime)
            Else

                Log.AddText("GPO Policy Refresh is turned off through GPO", True)
            End If


            Directory.Common.Log.AddText("Load global settings into the singleton.", True)

            ' Global settings load after the sync timer exists. Its first callback, due at 0 ms,
            ' may already be running on a thread-pool thread at the same time. An exception in
            ' either timer setup skips this load.
            Directory.Singleton.Instance.GetGlobalSettings()

        Catch ex As Exception
            Log.AddText(String.Format("ERROR: Setup timer callbacks. {0}", ex.ToString), True)
            System.Diagnostics.EventLog.WriteEntry(ProductName, String.Format("Error setting up timer callbacks.{0}{1}", vbNewLine, ex.Message), EventLogEntryType.Error, 3559)
        End Try

        Log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread with state always Nothing. If a load outlasts the period,
    ''' callbacks can overlap. The Try keeps exceptions from escaping the callback, where they would
    ''' end the process.
    ''' </summary>
    Private Sub OnDirectorySyncTimedEvent(ByVal state As Object)

        Try
            Log.AddHeader2("OnDirectorySyncTimedEvent")

            Log.AddText("Syncing User database.", True)

            Dim User As New Directory.DLAUser

            Log.AddText("Loading User database for all users.", True)
            User.Load()
            Log.AddText("User databases synced.", True)

            System.Diagnostics.EventLog.WriteEntry(ProductName, "User and Global Cache synchronisation operation completed.", EventLogEntryType.Information, 1554)

        Catch ex As Exception

            Log.AddText("An unexpected error occurred updating User and Global settings cache. " & ex.ToString, True)
            System.Diagnostics.EventLog.WriteEntry(ProductName, "An unexpected error occurred syncronising global settings and user cache." & System.Environment.NewLine & ex.Message, EventLogEntryType.Error, 3551)
        End Try

        Log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Only asks the directory singleton to process policy. The policy held in
    ''' _desktopLoginAgentPolicy, the timer intervals and the safe-mode registry settings chosen at
    ''' start are not recomputed here.
    ''' </summary>
    Private Sub OnGPOSyncTimedEvent(ByVal state As Object)

        Try
            Log.AddHeader2("OnGPOSyncTimedEvent")

            Log.AddText("Calling ProcessGPO in Directory Singleton", True)
            Directory.Singleton.Instance.ProcessGPO()

            System.Diagnostics.EventLog.WriteEntry(ProductName, "Group Policy settings were flagged for resync.", EventLogEntryType.Information, 1559)

        Catch ex As Exception
            Log.AddText("An unexpected error occurred updating GPOSyncTimedEvent." & ex.ToString, True)
            System.Diagnostics.EventLog.WriteEntry(ProductName, "Unexpected error during GPO sync." & System.Environment.NewLine & ex.Message, EventLogEntryType.Error, 3560)
        End Try

        Log.AddLineBlank()
    End Sub



    ''' <summary>
    ''' When the policy is on, registers a WinDLA entry under both SafeBoot lists, Minimal and
    ''' Network, with default value "Service", which Windows reads to allow that service in safe
    ''' mode. When off, it deletes each entry independently, so one failure does not stop the other.
    ''' </summary>
    Private Sub SetCredentialProviderInSafeMode()
        Log.AddHeader2("SetCredentialProviderInSafeMode")

        Dim SafemodeMinimalRegistryDir As String = "System\CurrentControlSet\Control\Safeboot\Minimal\"
        Dim SafemodeNetworkRegistryDir As String = "System\CurrentControlSet\Control\Safeboot\Network\"

        Log.AddText("EnableOTPinSafeMode: " & _desktopLoginAgentPolicy.EnableOTPinSafeMode.ToString, True)
        If _desktopLoginAgentPolicy.EnableOTPinSafeMode Then
            Try
                Log.AddText("Creating WinDLA in SafeBoot", True)

                'Add WinDLACredentialProvider to Safe Mode
                Dim m_HKLM As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine
                Dim m_Key_Minimal As Microsoft.Win32.RegistryKey = m_HKLM.CreateSubKey(SafemodeMinimalRegistryDir & "\\WinDLA")
                Dim m_Key_Network As Microsoft.Win32.RegistryKey = m_HKLM.CreateSubKey(SafemodeNetworkRegistryDir & "\\WinDLA")

                ' An empty value name writes the key's default value.
                Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\System\CurrentControlSet\Control\Safeboot\Minimal\WinDLA", "", "Service")
                Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\System\CurrentControlSet\Control\Safeboot\Network\WinDLA", "", "Service")

                m_Key_Minimal.Close()
                m_Key_Network.Close()

                Log.AddText("Creating WinDLA in SafeBoot complete", True)

            Catch ex As Exception
                Log.AddText("Error removing WinDLA registry key: " & ex.Message, True)
            End Try
        Else

            'Remove WinDLACredentialProvider from Safe Mode
            Try
                Log.AddText("Deleting WinDLA from SafeBoot Min", True)

                Dim m_HKLM As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine
                m_HKLM.DeleteSubKey(SafemodeMinimalRegistryDir & "\\WinDLA")
            Catch ex As Exception
                ' DeleteSubKey throws ArgumentException for a missing key, which Visual Basic
                ' reports as Err.Number 5. This branch therefore treats that as already removed
                ' rather than as a failure.
                If Err.Number = 5 Then
                    Log.AddText("WinDLA SafeBoot Min registry key has already been removed.", True)
                Else
                    Log.AddText("Error removing WinDLA SafeBoot Min registry key: " & ex.Message, True)
                End If
            End Try

            Try
                Log.AddText("Deleting WinDLA from SafeBoot Network", True)

                Dim m_HKLM As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine
                m_HKLM.DeleteSubKey(SafemodeNetworkRegistryDir & "WinDLA")
            Catch ex As Exception
                If Err.Number = 5 Then
                    Log.AddText("WinDLA SafeBoot Network registry key has already been removed.", True)
                Else
                    Log.AddText("Error removing WinDLA SafeBoot Network registry key: " & ex.Message, True)
                End If
            End Try

            Log.AddText("Deleting WinDLA from SafeBoot complete.", True)
        End If


        Log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Writes ProhibitFallbacks as 1 or 0 under the Credential Providers key to match
    ''' EnableOTPinSafeMode. Both branches write, so turning the policy off actively resets the
    ''' value. Registry here is the imported wrapper type, not Microsoft.Win32.Registry.
    ''' </summary>
    Private Sub SetEnableOTPinSafeMode()
        Log.AddHeader2("SetEnableOTPinSafeMode")
        Try
            ' Errors from opening or writing are caught and logged, and Initialise then proceeds
            ' to SetCredentialProviderInSafeMode.
            Dim invalidpinenabled As New Registry("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers")
            Log.AddText("EnableOTPinSafeMode: " & _desktopLoginAgentPolicy.EnableOTPinSafeMode.ToString, True)

            If _desktopLoginAgentPolicy.EnableOTPinSafeMode = True Then
                Log.AddText("Setting ProhibitFallbacks to 1", True)
                invalidpinenabled.SetValue("ProhibitFallbacks", 1)
                Log.AddText("Setting ProhibitFallbacks to 1 complete", True)
            Else
                Log.AddText("Setting ProhibitFallbacks to 0", True)
                invalidpinenabled.SetValue("ProhibitFallbacks", 0)
                Log.AddText("Setting ProhibitFallbacks to 0 complete", True)
            End If
        Catch ex As Exception
            Log.AddText("Error creating ProhibitFallbacks registry key: " & ex.Message, True)
        End Try

        Log.AddLineBlank()
    End Sub

#End Region

#Region "ServiceHost NamePipe"

    ''' <summary>
    ''' Builds the TCP binding used by the single endpoint. Clients must use matching size quotas,
    ''' transport security and transaction flow, or their calls are rejected.
    ''' </summary>
    Private Function GetNamedPipeBinding() As System.ServiceModel.NetTcpBinding

        Log.AddHeader2("GetNamedPipeBinding")

        Dim newServeiceNamePipeBinding As New ServiceModel.NetTcpBinding

        ' A session with no incoming message for 23 minutes is closed.
        newServeiceNamePipeBinding.ReceiveTimeout = New TimeSpan(0, 23, 0)
        newServeiceNamePipeBinding.MaxReceivedMessageSize = 2181876
        ' In buffered transfer mode, MaxBufferSize must equal MaxReceivedMessageSize, so the two
        ' are kept identical.
        newServeiceNamePipeBinding.MaxBufferSize = 2181876
        newServeiceNamePipeBinding.MaxBufferPoolSize = 2181876
        ' Caps pooled connections at five.
        newServeiceNamePipeBinding.MaxConnections = 5
        newServeiceNamePipeBinding.ReaderQuotas.MaxArrayLength = 2181876
        newServeiceNamePipeBinding.TransactionFlow = True
        newServeiceNamePipeBinding.TransferMode = TransferMode.Buffered
        ' Transport security on net.tcp defaults to Windows stream security, so callers
        ' authenticate with Windows credentials.
        newServeiceNamePipeBinding.Security.Mode = SecurityMode.Transport
        newServeiceNamePipeBinding.OpenTimeout = New TimeSpan(0, 23, 0)

        Log.AddText("Binding set complete", True)

        Log.AddLineBlank()

        Return newServeiceNamePipeBinding

    End Function

#End Region

#Region "Process"

    ''' <summary>
    ''' Core.Singleton must be initialised before GetLogfile is called on its instance. Opening the
    ''' log here, in the constructor, makes Log available to every later step.
    ''' </summary>
    Private Sub InitialiseProcess()
        'Set process config
        Core.Singleton.Initialise(New ProcessSettings(ProcessType.WindowsService))

        'Open/create log file
        Log = Core.Singleton.Instance.GetLogfile("WinDLAService-{0}", False)

    End Sub

#End Region

#Region "Main"
    ''' <summary>
    ''' The constructor, and with it the log, runs before Run. Run blocks until the service stops,
    ''' while the service control manager drives OnStart and OnStop.
    ''' </summary>
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Shared Sub Main()
        System.ServiceProcess.ServiceBase.Run(New System.ServiceProcess.ServiceBase() {New Service()})
    End Sub
#End Region

#Region "Designer Code"

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally guarantees the base class disposes even if disposing the components throws.
        Try
            If disposing AndAlso Not (components Is Nothing) Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = Service.ProductName
    End Sub

#End Region

End Class
