' Holds one process-wide set of lazily built agent objects: the desktop login agent policy, a
' domain controller manager, an authentication server manager and global settings. The getters
' build each object on first use in dependency order: the policy, then the domain controller
' manager, then the authentication server manager that takes both, and global settings only after
' that manager exists. Most getters hold the shared _lock, and SyncLock is reentrant on the same
' thread, so getters that call each other inside it do not deadlock. ProcessGPO reloads the policy
' and, when it has changed, drops and rebuilds the two managers.
Imports System.Diagnostics
Imports System.ServiceProcess
Imports System.Threading
Imports Fenrirex.Core

Public Class Singleton
#Region "Construction"
    Private _dlaGlobalSettings As DLAGlobalSettings
    Private _authenticationServerManager As AuthenticationServerManager
    Private _domainControllerManager As DomainControllerManager
    Private _desktopLoginAgentPolicyValues As DesktopLoginAgentPolicy
    Private _programFolder As String

    ''' <summary>
    ''' Created by Instance on its first call and kept for the life of the process.
    ''' </summary>
    Private Shared _instance As Singleton = Nothing
    ' Objects for locking and assuring thread 
    ' safety while creating a unique instance 
    Private Shared ReadOnly _lock As New [Object]()

    Public Sub New()
        Try
            Dim programFolderKey As Registry = New Registry("HKEY_LOCAL_MACHINE\SOFTWARE\Fenrirex\Windows Desktop Agent")
            ' If GetValue returns Nothing, ToString throws and the catch below logs the error,
            ' leaving _programFolder as Nothing.
            _programFolder = programFolderKey.GetValue("ProgramFolder", RegistryValueKind.String, Nothing).ToString()
            ' A trailing backslash is added so callers can append file names directly; for
            ' example, C:\Agent becomes C:\Agent\.
            If Not (_programFolder.EndsWith("\")) Then
                _programFolder &= "\"
            End If
            Common.Log.AddText("ProgramFolder: " & _programFolder.ToString, True, ".ctor")
        Catch ex As Exception
            Common.Log.AddText($"Error: {ex.Message}", True, ".ctor")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"Unable to access the ProgramFolder key in the registry.{vbNewLine}Cache Updates have been temporarily disabled.", EventLogEntryType.Error, 3874)
        End Try
    End Sub

    Public Shared Function Instance() As Singleton
        ' This uses a lock to make the object thread safe
        SyncLock _lock
            If _instance Is Nothing Then
                _instance = New Singleton()
            End If

            ' There is no possibility for more than one instances of this to be created hence returning the new instance
            Return _instance
        End SyncLock
    End Function
#End Region

#Region "Getters"
    Public Function GetProgramFolder() As String
        Return _programFolder
    End Function

    Public Function GetAuthenticationServerManager() As AuthenticationServerManager
        Common.Log.AddHeader1("GetAuthenticationServerManager")
        SyncLock _lock
            If _authenticationServerManager Is Nothing Then
                Common.Log.AddText("AuthenticationServerManager is nothing", True, "GetAuthenticationServerManager")

                Common.Log.AddText("Calling GetDesktopLoginAgentPolicyValues()", True, "GetAuthenticationServerManager")
                ' The policy is loaded before the domain controller manager because creating that
                ' manager depends on the policy's server names.
                GetDesktopLoginAgentPolicyValues()

                Common.Log.AddText("Calling GetDomainControllerManager()", True, "GetAuthenticationServerManager")
                GetDomainControllerManager()

                Common.Log.AddText("New AuthenticationServerManager", True, "GetAuthenticationServerManager")
                ' _domainControllerManager may be Nothing at this point, which happens when the
                ' policy names Fenrirex servers.
                _authenticationServerManager = New AuthenticationServerManager(_desktopLoginAgentPolicyValues.ToAuthenticationServerManagerPolicy, _domainControllerManager)
            Else
                Common.Log.AddText("Using existing AuthenticationServerManager", True, "GetAuthenticationServerManager")
            End If
            Common.Log.AddLineBlank()

            Return _authenticationServerManager
        End SyncLock
    End Function

    Public Function HasAuthenticationServerManager() As Boolean
        Return Not _authenticationServerManager Is Nothing
    End Function

    Public Function GetDomainControllerManager() As DomainControllerManager
        Common.Log.AddHeader1("GetDomainControllerManager")
        SyncLock _lock
            If _domainControllerManager Is Nothing Then
                Common.Log.AddText("DomainControllerManager is nothing", True, "GetDomainControllerManager")

                Common.Log.AddText("Calling GetDesktopLoginAgentPolicyValues()", True, "GetDomainControllerManager")
                GetDesktopLoginAgentPolicyValues()

                ' A domain controller manager is built only when the policy lists no Fenrirex
                ' servers. Otherwise the field stays Nothing and this check reruns on every call,
                ' which is cheap because the policy is cached.
                If _desktopLoginAgentPolicyValues.FenrirexServerNames Is Nothing OrElse _desktopLoginAgentPolicyValues.FenrirexServerNames.Count = 0 Then
                    Common.Log.AddText("Getting process settings object", True, "GetDomainControllerManager")
                    Dim psDirectory As New ProcessSettings(ProcessType.DirectoryMonitor)

                    Common.Log.AddText("new DomainControllerManager", True, "GetDomainControllerManager")
                    _domainControllerManager = New DomainControllerManager(psDirectory)
                    ' Callers that go through the locked getters wait until Load has finished.
                    _domainControllerManager.Load()
                Else
                    _domainControllerManager = Nothing
                End If
            End If
            Common.Log.AddLineBlank()

            Return _domainControllerManager
        End SyncLock
    End Function

    Public Function HasDomainControllerManager() As Boolean
        Return Not _domainControllerManager Is Nothing
    End Function

    Public Function GetGlobalSettings() As DLAGlobalSettings
        Common.Log.AddHeader1("GetGlobalSettings")
        SyncLock _lock
            If _dlaGlobalSettings Is Nothing Then
                Common.Log.AddText("Calling GetAuthenticationServerManager()", True, "GetGlobalSettings")
                ' Called only for its side effect, so global settings are loaded after the policy
                ' and both managers exist.
                GetAuthenticationServerManager()

                Common.Log.AddText("New DLAGlobalSettings", True, "GetGlobalSettings")
                _dlaGlobalSettings = New DLAGlobalSettings()
                _dlaGlobalSettings.Load()
            End If
        End SyncLock
        Common.Log.AddLineBlank()

        Return _dlaGlobalSettings
    End Function

    Public Function HasGPOSettingsDLA() As Boolean
        Return _desktopLoginAgentPolicyValues IsNot Nothing
    End Function

    Public Function GetDesktopLoginAgentPolicyValues() As DesktopLoginAgentPolicy
        Common.Log.AddHeader1("GetDesktopLoginAgentPolicyValues")
        ' Takes no lock itself; the locked getters call it while holding _lock. Unlike ProcessGPO,
        ' it loads the policy only once, when creating it.
        If _desktopLoginAgentPolicyValues Is Nothing Then
            Common.Log.AddText("New DesktopLoginAgentPolicy", True, "GetDesktopLoginAgentPolicyValues")
            _desktopLoginAgentPolicyValues = New DesktopLoginAgentPolicy()

            Common.Log.AddText("Loading DesktopLoginAgentPolicy", True, "GetDesktopLoginAgentPolicyValues")
            _desktopLoginAgentPolicyValues.Load()
        End If
        Common.Log.AddLineBlank()

        Return _desktopLoginAgentPolicyValues
    End Function

    Public Function HasGlobalSettings() As Boolean
        Return _dlaGlobalSettings IsNot Nothing
    End Function

    Public Function GetAuthenticationServerStatus() As AuthenticationServerStatus
        Common.Log.AddHeader1("GetAuthenticationServerStatus")
        Common.Log.AddText("Calling GetAuthenticationServerManager()", True, "GetAuthenticationServerStatus")
        Dim manager As AuthenticationServerManager = GetAuthenticationServerManager()
        Dim serverStatus As AuthenticationServerStatus = Nothing

        Try
            Common.Log.AddText("Getting Authentication Server Status", True, "GetAuthenticationServerStatus")
            ' GetAwaiter().GetResult() blocks until the async call finishes and rethrows the
            ' original exception rather than an AggregateException, so the catch logs the real
            ' message.
            serverStatus = manager.GetStatusAsync().GetAwaiter().GetResult()
        Catch ex As Exception
            Common.Log.AddText($"Unexpected error getting Authentication Server Status: {ex.ToString}", True, "GetAuthenticationServerStatus")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"Unable to get Authentication Server Status.{vbNewLine}Error message: {ex.Message}.", EventLogEntryType.Error, 3856)
        End Try

        Common.Log.AddText($"Current Authentication Server Status: {serverStatus}", True, "GetAuthenticationServerStatus")
        Common.Log.AddLineBlank()

        ' Nothing when the status call failed.
        Return serverStatus
    End Function
#End Region

#Region "Settings"
    Public Sub ProcessGPO()
        Common.Log.AddHeader1("ProcessGPO")
        SyncLock _lock
            If _desktopLoginAgentPolicyValues Is Nothing Then
                Common.Log.AddText("New DesktopLoginAgentPolicy", True, "ProcessGPO")
                _desktopLoginAgentPolicyValues = New DesktopLoginAgentPolicy()
            End If

            Common.Log.AddText("Loading GPOSettings", True, "ProcessGPO")
            ' Load runs on every call, even for an existing policy, so a changed group policy is
            ' picked up. PolicyChanged then decides whether anything is rebuilt.
            _desktopLoginAgentPolicyValues.Load()
            If _desktopLoginAgentPolicyValues.PolicyChanged Then
                Common.Log.AddText("New policy found", True, "ProcessGPO")
                ' Both managers are cleared so the getter rebuilds them from the new policy;
                ' _dlaGlobalSettings is kept as it is.
                _domainControllerManager = Nothing
                _authenticationServerManager = Nothing

                Common.Log.AddText("Calling GetAuthenticationServerManager", True, "ProcessGPO")
                GetAuthenticationServerManager()
            End If
        End SyncLock
    End Sub
#End Region
End Class
