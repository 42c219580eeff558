' Keeps one process-wide object that hands out the program folder, the desktop login agent policy,
' the global settings and the two server managers, building each on first request and caching it.
' Creation is guarded by the shared _lock; nested Get calls already inside that lock re-enter it,
' because SyncLock allows the owning thread back in. The authentication server manager depends on
' the policy and the domain controller manager, so asking for it builds those first. ProcessGPO
' reloads the policy and, when it reports a change, drops both managers and rebuilds them straight
' away.
Imports Fenrirex.Core

''' <summary>
''' Singleton Design Pattern
''' http://www.codeproject.com/Articles/17035/Singleton-Design-Pattern-in-VB-NET
''' </summary>
''' <summary>
''' Holds one shared copy of the program folder, policy, global settings and server managers. Each
''' object is created on first request under _lock.
''' </summary>
Public Class Singleton
    'Hold a reference to the GPOSettings
    Private _dlaGlobalSettings As DLAGlobalSettings
    ''' <summary>
    ''' Built from the policy plus _domainControllerManager; set back to Nothing and rebuilt by
    ''' ProcessGPO when the policy changes.
    ''' </summary>
    Private _authenticationServerManager As AuthenticationServerManager
    Private _domainControllerManager As DomainControllerManager
    ''' <summary>
    ''' Loaded once on first use; ProcessGPO reloads it in place on every call.
    ''' </summary>
    Private _desktopLoginAgentPolicyValues As DesktopLoginAgentPolicy
    ''' <summary>
    ''' Always ends with a backslash once read, e.g. C:\Prog becomes C:\Prog\.
    ''' </summary>
    Private _programFolder As String

    ''' <summary>
    ''' If reading the registry fails, the error is logged and written to the event log with id
    ''' 3874, and construction still completes; _programFolder keeps Nothing if the read or ToString
    ''' failed.
    ''' </summary>
    Public Sub New()
        'This is a backup just in case this has failed so the class still works
        Try
            Dim rk As New Registry("HKEY_LOCAL_MACHINE\SOFTWARE\Fenrirex\WinDLA")

            _programFolder = rk.GetValue("ProgramFolder", Microsoft.Win32.RegistryValueKind.String, Nothing).ToString
            If Not _programFolder.EndsWith("\") Then
                _programFolder = _programFolder & "\"
            End If
            Common.Log.AddText("ProgramFolder: " & _programFolder.ToString, True)

        Catch ex As Exception
            Common.Log.AddText("Error: " & ex.Message, True)
            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent",
                        "Unable to access the ProgramFolder key in the registry." & vbCrLf & "Cache Updates have been temporarily disabled.",
                        EventLogEntryType.Error, 3874)

        End Try

    End Sub


    ''' <summary>
    ''' Created lazily by Instance, which is the intended way to get the shared object.
    ''' </summary>
    Private Shared _instance As Singleton = Nothing
    'This object will be used to lock the class
    Private Shared ReadOnly _lock As New Object()
    ''' <summary>
    ''' Return an instance of the Singleton class.
    ''' </summary>
    Public Shared Function Instance() As Singleton

        ' The check and the creation sit inside one lock, so two threads calling at once still get
        ' the same object.
        SyncLock _lock
            'Make sure another object hasn't created the instance
            If _instance Is Nothing Then
                _instance = New Singleton()
            End If
            Return _instance
        End SyncLock
    End Function

    Public Function GetProgramFolder() As String
        Return _programFolder
    End Function

    Public Function GetAuthenticationServerManager() As AuthenticationServerManager
        Common.Log.AddHeader1("GetAuthenticationServerManager")

        Dim manager As AuthenticationServerManager
        SyncLock _lock
            If _authenticationServerManager Is Nothing Then
                Common.Log.AddText("AuthenticationServerManager is nothing", True)
                Common.Log.AddText("Calling GetDesktopLoginAgentPolicyValues()", True)

                ' The policy and the domain controller manager must exist before the constructor
                ' below reads them.
                GetDesktopLoginAgentPolicyValues()

                Common.Log.AddText("Calling GetDomainControllerManager()", True)
                GetDomainControllerManager()

                Common.Log.AddText("New AuthenticationServerManager", True)
                ' When the policy lists server names and the legacy flag is off,
                ' GetDomainControllerManager leaves _domainControllerManager as Nothing, and that
                ' is what is passed here.
                _authenticationServerManager = New AuthenticationServerManager(_desktopLoginAgentPolicyValues.ToAuthenticationServerManagerPolicy, _domainControllerManager)

            Else
                Common.Log.AddText("Using existing AuthenticationServerManager", True)
            End If
            ' Copied while still holding the lock, so the value returned is the one seen inside
            ' it.
            manager = _authenticationServerManager
        End SyncLock
        Common.Log.AddLineBlank()

        Return manager

    End Function

    Public Function HasAuthenticationServerManager() As Boolean
        Return _authenticationServerManager IsNot Nothing

    End Function

    Public Function GetDomainControllerManager() As DomainControllerManager
        Common.Log.AddHeader1("GetDomainControllerManager")


        SyncLock _lock
            If _domainControllerManager Is Nothing Then
                Common.Log.AddText("DomainControllerManager is nothing", True)
                Common.Log.AddText("Calling GetDesktopLoginAgentPolicyValues()", True)

                GetDesktopLoginAgentPolicyValues()

                ' Or binds with OrElse left to right, so this reads (legacy Or names missing)
                ' OrElse names empty; a manager is built for legacy mode or when no server names
                ' are listed.
                If _desktopLoginAgentPolicyValues.UseLegacyFenrirexServers Or _desktopLoginAgentPolicyValues.FenrirexServerNames Is Nothing OrElse _desktopLoginAgentPolicyValues.FenrirexServerNames.Count = 0 Then
                    Common.Log.AddText("Getting process settings object", True)
                    Dim p As New ProcessSettings(ProcessType.WinDLA)

                    Common.Log.AddText("new DomainControllerManager", True)
                    _domainControllerManager = New DomainControllerManager(p)
                    _domainControllerManager.Load()
                Else
                    ' With server names set and legacy off, no domain controller manager is kept.
                    _domainControllerManager = Nothing
                End If


            End If
            Common.Log.AddLineBlank()
            Return _domainControllerManager
        End SyncLock

    End Function

    Public Function HasDomainControllerManager() As Boolean
        Return _domainControllerManager IsNot Nothing

    End Function

    Public Function GetGlobalSettings() As DLAGlobalSettings
        Common.Log.AddHeader1("GetGlobalSettings")
        SyncLock _lock
            If _dlaGlobalSettings Is Nothing Then
                Common.Log.AddText("New DLAGlobalSettings", True)
                _dlaGlobalSettings = New DLAGlobalSettings
                _dlaGlobalSettings.Load()
            End If
        End SyncLock
        Common.Log.AddLineBlank()

        Return _dlaGlobalSettings
    End Function

    Public Function HasGPOSettingsDLA() As Boolean
        Return (_desktopLoginAgentPolicyValues IsNot Nothing)

    End Function

    Public Function GetDesktopLoginAgentPolicyValues() As DesktopLoginAgentPolicy
        Common.Log.AddHeader1("GetDesktopLoginAgentPolicyValues")
        ' No lock is taken here; the callers above already hold _lock when they reach it.
        If _desktopLoginAgentPolicyValues Is Nothing Then
            Common.Log.AddText("New DesktopLoginAgentPolicy", True)
            _desktopLoginAgentPolicyValues = New DesktopLoginAgentPolicy
            Common.Log.AddText("Loading DesktopLoginAgentPolicy", True)

            _desktopLoginAgentPolicyValues.Load()

        End If
        Common.Log.AddLineBlank()

        Return _desktopLoginAgentPolicyValues

    End Function


    Public Function HasGlobalSettings() As Boolean
        Return (_dlaGlobalSettings IsNot Nothing)

    End Function

    Public Function GetAuthenticationServerStatus() As AuthenticationServerStatus
        Common.Log.AddHeader1("GetAuthenticationServerStatus")
        Common.Log.AddText("Calling GetAuthenticationServerManager()", True)
        Dim manager As AuthenticationServerManager = GetAuthenticationServerManager()

        Dim serverStatus As AuthenticationServerStatus = Nothing

        Try
            Common.Log.AddText("Getting Authentication Server Status", True)
            ' Blocks until the async call finishes; GetAwaiter().GetResult rethrows the task's own
            ' exception rather than an AggregateException.
            serverStatus = manager.GetStatusAsync().GetAwaiter().GetResult()
        Catch ex As Exception
            Common.Log.AddText(String.Format("Unexpected error getting Authentication Server Status: {0}", ex), True)

            ' On failure the status stays Nothing and is returned as such, after an event log
            ' entry with id 3856.
            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent",
                        String.Format("Unable to get Authentication Server Status.{0}Unexpected error: {1}.", vbCrLf, ex.Message),
                        EventLogEntryType.Error, 3856)

        End Try


        Common.Log.AddText(String.Format("Current Authentication Server Status: {0}", serverStatus), True)

        Common.Log.AddLineBlank()

        Return serverStatus
    End Function

    Public Sub ProcessGPO()
        Common.Log.AddHeader1("ProcessGPO")

        SyncLock _lock
            If _desktopLoginAgentPolicyValues Is Nothing Then
                Common.Log.AddText("New DesktopLoginAgentPolicy", True)

                _desktopLoginAgentPolicyValues = New DesktopLoginAgentPolicy
            End If

            Common.Log.AddText("Loading GPOSettings", True)
            ' Load is called on every run, even for a fresh object, so PolicyChanged reflects the
            ' latest read.
            _desktopLoginAgentPolicyValues.Load()

            If _desktopLoginAgentPolicyValues.PolicyChanged Then
                Common.Log.AddText("New policy found", True)
                ' Both managers are cleared before rebuilding, so GetAuthenticationServerManager
                ' sees Nothing and recreates the domain controller manager too; global settings
                ' are not touched.
                _domainControllerManager = Nothing
                _authenticationServerManager = Nothing

                Common.Log.AddText("Calling GetAuthenticationServerManager", True)
                'The FenriRex Authentication Server Manager needs recreating object
                GetAuthenticationServerManager()

            End If
        End SyncLock
    End Sub

End Class
