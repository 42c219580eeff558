' Holds one process-wide object that creates and caches shared services on first use. These are an
' Active Directory connection, global settings reloaded after 15 minutes, domain controller, push
' and licence managers, and log files by name. It also builds fresh named-pipe clients for the
' Windows service channels. Instance creates the object with default ProcessSettings, and
' Initialise replaces it with given settings, so Initialise must run before callers take Instance
' for those settings to reach them. The instance, connection, licence manager and log cache share
' _lock; settings, domain controller manager and push manager each have their own lock.
Imports System
Imports System.Collections.Generic
Imports System.Net.Sockets
Imports System.Diagnostics
Imports System.IO

Imports Fenrirex.Interfaces.Configuration

Public Class Singleton

    ''' <summary>
    ''' Shared rather than per instance, so every new instance resets it to MinValue and the next
    ''' GetGlobalSettings call reloads.
    ''' </summary>
    Private Shared _lastUpdate As DateTime
    Private _activeDirectoryConnection As ActiveDirectoryConnection
    Private _globalSettings As GlobalSettings
    Private _domainControllerManager As DomainControllerManager
    Private _pushManager As PushManager
    Private _licenceManager As Licensing.LicenceManager

    ''' <summary>
    ''' Keyed by the name passed to GetLogfile, not the resolved file name, so repeated calls with
    ''' one template return the same Logfile.
    ''' </summary>
    Private _logs As Dictionary(Of String, Logfile)
    Private _developmentMode As Boolean

    Private _processSettings As ProcessSettings
    Private Shared _instance As Singleton = Nothing

    Private Shared ReadOnly _lock As New Object()
    Private Shared ReadOnly _settingsLock As New Object()
    Private Shared ReadOnly _domainControllerManagerLock As New Object()
    Private Shared ReadOnly _pushManagerLock As New Object()

    ''' <summary>
    ''' Registers the event source in the Application log when absent and enables development mode
    ''' when a debugger is attached; a failure here is written to the event log rather than
    ''' rethrown.
    ''' </summary>
    Public Sub New(ByVal processSettings As ProcessSettings)
        _lastUpdate = DateTime.MinValue
        _processSettings = processSettings

        Try
            If Not EventLog.SourceExists(EventLogs.FenrirexCore) Then
                EventLog.CreateEventSource(EventLogs.FenrirexCore, "Application")
            End If

            _developmentMode = System.Diagnostics.Debugger.IsAttached
            If _developmentMode Then
                EventLog.WriteEntry(EventLogs.FenrirexCore, "Fenrirex is running in development mode.", EventLogEntryType.Warning, 2527)
            End If

        Catch ex As Exception
            EventLog.WriteEntry(EventLogs.FenrirexCore, $"An exception occurred initialising shared memory.{Environment.NewLine}{ex}", EventLogEntryType.Error, 3537)
        End Try
    End Sub

    Public Shared Function Instance() As Singleton
        SyncLock _lock
            If _instance Is Nothing Then ' Lazy initialisation
                _instance = New Singleton(New ProcessSettings())
            End If

            Return _instance
        End SyncLock
    End Function

    ''' <summary>
    ''' Replaces any existing instance; callers still holding the old one keep its cached objects.
    ''' </summary>
    Public Shared Sub Initialise(ByVal settings As ProcessSettings)
        SyncLock _lock
            _instance = New Singleton(settings)
        End SyncLock
    End Sub

    Public ReadOnly Property Connection() As ActiveDirectoryConnection
        Get
            SyncLock _lock
                If _activeDirectoryConnection Is Nothing Then
                    _activeDirectoryConnection = New ActiveDirectoryConnection
                End If
                Return _activeDirectoryConnection
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Clears the connection and settings so the next access recreates them; the licence manager is
    ''' cleared only when licencing is True, and the domain controller, push and log caches are
    ''' kept.
    ''' </summary>
    Public Sub Reset(ByVal licencing As Boolean)
        SyncLock _lock
            _activeDirectoryConnection = Nothing
            _globalSettings = Nothing
            If (licencing) Then
                _licenceManager = Nothing
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reloads when nothing is cached or the last load is over 15 minutes old: after a load at
    ''' 10:00, a call at 10:16 finds 10:15 earlier than now and reloads, while a call at 10:14
    ''' returns the cache.
    ''' </summary>
    Public Function GetGlobalSettings() As GlobalSettings
        Dim tempDate As DateTime = _lastUpdate.AddMinutes(15.0)
        Dim currentDate As DateTime = DateTime.Now

        If _globalSettings Is Nothing OrElse DateTime.Compare(tempDate, currentDate) < 0 Then
            GetGlobalSettingsNoCache()
        End If

        Return _globalSettings
    End Function

    ''' <summary>
    ''' The new object is fully loaded before it replaces the field, so readers never see a
    ''' half-loaded one; if Load throws, the previous settings and timestamp stay.
    ''' </summary>
    Public Function GetGlobalSettingsNoCache() As GlobalSettings
        SyncLock _settingsLock
            Dim tmpSettings As New GlobalSettings
            tmpSettings.Load()
            _globalSettings = tmpSettings
            _lastUpdate = DateTime.Now
            Return _globalSettings
        End SyncLock
    End Function

    Public Function GetDomainControllerManager() As DomainControllerManager
        SyncLock _domainControllerManagerLock
            If _domainControllerManager Is Nothing Then
                ' Created and loaded once; Reset does not clear it, so later calls return the same
                ' manager.
                _domainControllerManager = New DomainControllerManager(_processSettings)
                _domainControllerManager.Load()
            End If

            Return _domainControllerManager
        End SyncLock
    End Function

    Public Function GetPushManager() As PushManager
        SyncLock _pushManagerLock
            If _pushManager Is Nothing Then
                _pushManager = New PushManager()
            End If

            Return _pushManager
        End SyncLock
    End Function

    Public Function GetLicenceManager() As Licensing.LicenceManager
        SyncLock _lock
            If _licenceManager Is Nothing Then
                _licenceManager = New Licensing.LicenceManager()
                ' Loads with freshly read settings, which also refreshes the settings cache and
                ' timestamp; _settingsLock is taken here while _lock is held.
                _licenceManager.Load(GetGlobalSettingsNoCache())
            End If

            Return _licenceManager
        End SyncLock
    End Function

    Public Function GetWindowsServiceLicenceChannel() As ServiceWire.NamedPipes.NpClient(Of IWindowsServiceLicenceChannel)
        ' Each call builds a new client; the timeout's milliseconds are converted to Integer, so a
        ' setting beyond the Int32 range throws OverflowException.
        Dim npEndPoint As New ServiceWire.NamedPipes.NpEndPoint("/Fenrirex/Service/LicenceChannel", CType(_processSettings.LicenceChannelTimeout.TotalMilliseconds, Integer))
        Return New ServiceWire.NamedPipes.NpClient(Of IWindowsServiceLicenceChannel)(npEndPoint, Nothing, Nothing)
    End Function

    Public Function GetWindowsServiceAuthenticationChannel() As ServiceWire.NamedPipes.NpClient(Of IWindowsServiceAuthenticationChannel)
        Dim npEndPoint As New ServiceWire.NamedPipes.NpEndPoint("/Fenrirex/Service/AuthenticationChannel", CType(_processSettings.AuthenticationChannelTimeout.TotalMilliseconds, Integer))
        Return New ServiceWire.NamedPipes.NpClient(Of IWindowsServiceAuthenticationChannel)(npEndPoint, Nothing, Nothing)
    End Function

    Public Function GetWindowsServiceCmsEventsChannel() As ServiceWire.NamedPipes.NpClient(Of IWindowsServiceCmsEventsChannel)
        ' Takes its timeout from the authentication channel setting.
        Dim npEndPoint As New ServiceWire.NamedPipes.NpEndPoint("/Fenrirex/Service/CmsEventsChannel", CType(_processSettings.AuthenticationChannelTimeout.TotalMilliseconds, Integer))
        Return New ServiceWire.NamedPipes.NpClient(Of IWindowsServiceCmsEventsChannel)(npEndPoint, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Returns the cached Logfile for this name or creates one, so overwrite has an effect only on
    ''' the first call for a name.
    ''' </summary>
    Public Function GetLogfile(ByVal logFileName As String, Optional overwrite As Boolean = False) As Logfile
        SyncLock _lock
            If _logs Is Nothing Then
                _logs = New Dictionary(Of String, Logfile)

                ' Registered once, before the first Logfile, so legacy code-page encodings resolve
                ' on runtimes that do not include them. Mono includes them, and its copy of the
                ' provider breaks the default encoding lookup there.
                If Type.GetType("Mono.Runtime") Is Nothing Then System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
            End If

            Dim logfile As Logfile = Nothing
            _logs.TryGetValue(logFileName, logfile)

            If logfile Is Nothing Then
                ' Without a logging folder a parameterless Logfile is used and SafeLog keeps its
                ' default.
                If String.IsNullOrEmpty(_processSettings.LoggingFolder) Then
                    logfile = New Logfile
                Else
                    'We want the file to be unique
                    Dim dateNow As DateTime = DateTime.Now
                    ' logFileName is a format string whose {0} receives year, month, day, hour,
                    ' minute and second joined without zero padding, so hour 9 contributes 9, not
                    ' 09.
                    Dim fileName As String = String.Format(logFileName, String.Format("{0}{1}{2}{3}{4}{5}", dateNow.Year, dateNow.Month, dateNow.Day, dateNow.Hour, dateNow.Minute, dateNow.Second))

                    logfile = New Logfile(fileName, _processSettings.LoggingFolder, _processSettings.LoggingEnabled, overwrite)
                    logfile.SafeLog = True
                End If

                ' AddVersion runs once per new Logfile, before it is cached; later calls for the
                ' same name skip it.
                logfile.AddVersion()
                _logs.Add(logFileName, logfile)
            End If

            Return logfile
        End SyncLock
    End Function

    Public Function GetProcessSettings() As ProcessSettings
        Return _processSettings
    End Function
End Class
