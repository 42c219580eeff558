' Builds the timeout, domain-server and logging settings for one process type. It starts from
' hard-coded defaults and then overwrites them with values read from up to two registry keys. The
' constructor fixes the order of steps: register the event source, apply defaults, then read the
' settings key and the policy key, so a value read later replaces one read earlier. Each group of
' values is read inside its own Try, so a failure there becomes a warning in the Application event
' log and leaves that group at its previous value instead of aborting construction.
Imports System.Diagnostics
Imports System.IO
Public Class ProcessSettings

    Public Property RadiusInteropTimeout As TimeSpan
    Public Property AuthenticationChannelTimeout As TimeSpan
    Public Property LicenceChannelTimeout As TimeSpan
    Public Property DomainControllerRefreshTime As TimeSpan
    Public Property DomainAccessTimeout As TimeSpan
    Public Property PushWebProxyTimeout As TimeSpan
    Public Property PushWebProxyPingTimeout As TimeSpan
    Public Property DomainGCs As String()
    Public Property DomainDCs As String()

    Public Property LoggingEnabled As Boolean
    Public Property LoggingFolder As String = String.Empty
    Public Property ProgramFolder As String = String.Empty
    Public ReadOnly Property ProcessType As ProcessType

    ''' <summary>
    ''' With no argument, the process type is AuthenticationServer, which has no policy key, so only
    ''' the settings key is read.
    ''' </summary>
    Public Sub New()
        Me.New(ProcessType.AuthenticationServer)
    End Sub

    Public Sub New(type As ProcessType)
        _ProcessType = type
        ' The source is registered before any loader runs because every loader's Catch writes to
        ' it.
        If Not EventLog.SourceExists(EventLogs.FenrirexCore) Then EventLog.CreateEventSource(EventLogs.FenrirexCore, "Application")
        SetDefaults()
        ' Item1 is the settings key and Item2 the policy key; when either is Nothing or empty, its
        ' block is skipped.
        Dim paths = GetRegistryPaths(type)
        If Not String.IsNullOrEmpty(paths.Item1) Then
            LoadProgramFolderSettings(paths.Item1)
            LoadLoggingSettings(paths.Item1)
            If type = ProcessType.AuthenticationServer Or type = ProcessType.AdfsAgent Or type = ProcessType.ExchangeAgent Then LoadPolicyInfo(paths.Item1)
        End If
        If Not String.IsNullOrEmpty(paths.Item2) Then
            ' The Windows Desktop agent takes logging only from its settings key and takes policy
            ' info only from its policy key; WinDLA never loads policy info.
            If Not type = ProcessType.WindowsDesktopAgent Then LoadLoggingSettings(paths.Item2)
            If type = ProcessType.WindowsDesktopAgent Or type = ProcessType.DomainControllerAgent Then LoadPolicyInfo(paths.Item2)
        End If
    End Sub
    ''' <summary>
    ''' A type not listed leaves both paths Nothing, so the constructor keeps only the defaults.
    ''' </summary>
    Public Function GetRegistryPaths(type As ProcessType) As (String, String)
        Dim settingsPath As String = Nothing
        Dim policyPath As String = Nothing
        Select Case type
            Case ProcessType.AuthenticationServer
                settingsPath = "SOFTWARE\Fenrirex\Authentication Server"
                policyPath = Nothing
            Case ProcessType.AdfsAgent
                settingsPath = "SOFTWARE\Fenrirex\ADFS Agent"
                policyPath = "SOFTWARE\Policies\Fenrirex\ADFS Agent"
            Case ProcessType.DomainControllerAgent
                settingsPath = "SOFTWARE\Fenrirex\Domain Controller Agent"
                policyPath = "SOFTWARE\Policies\Fenrirex\Domain Controller Agent"
            Case ProcessType.ExchangeAgent
                settingsPath = "SOFTWARE\Fenrirex\Exchange Agent"
                policyPath = "SOFTWARE\Policies\Fenrirex\Exchange Agent"
            Case ProcessType.WindowsDesktopAgent
                settingsPath = "SOFTWARE\Fenrirex\Windows Desktop Agent"
                policyPath = "SOFTWARE\Policies\Fenrirex\Windows Desktop Agent"
            Case ProcessType.WinDLA
                settingsPath = "SOFTWARE\Fenrirex\WinDLA"
                policyPath = "SOFTWARE\Policies\Fenrirex\WinDLA"
        End Select
        Return (settingsPath, policyPath)
    End Function
    ''' <summary>
    ''' The timeout defaults of 60 minutes, 150 seconds and 120 seconds match the values
    ''' LoadPolicyInfo substitutes when the registry holds 0. Nothing in DomainGCs or DomainDCs
    ''' means no list was configured.
    ''' </summary>
    Private Sub SetDefaults()
        DomainGCs = Nothing
        DomainDCs = Nothing
        RadiusInteropTimeout = TimeSpan.FromSeconds(150)
        AuthenticationChannelTimeout = TimeSpan.FromSeconds(30)
        LicenceChannelTimeout = TimeSpan.FromSeconds(120)
        RadiusInteropTimeout = TimeSpan.FromSeconds(150)
        DomainControllerRefreshTime = TimeSpan.FromMinutes(60)
        DomainAccessTimeout = TimeSpan.FromSeconds(15)
        PushWebProxyTimeout = TimeSpan.FromSeconds(120)
        PushWebProxyPingTimeout = TimeSpan.FromSeconds(15)
    End Sub
    Private Sub LoadProgramFolderSettings(path As String)
        Dim reg As New Registry(path)
        ' The folder is cleared first, so a failed or empty read leaves ProgramFolder empty rather
        ' than stale.
        ProgramFolder = ""

        Try

            ' If GetValue returns Nothing, ToString throws, and the Catch records event 2540 while
            ' ProgramFolder stays empty.
            Dim value = reg.GetValue("ProgramFolder", Microsoft.Win32.RegistryValueKind.String, Nothing).ToString
            If Not String.IsNullOrEmpty(value) Then
                ProgramFolder = Common.PathWithSlash(value)
            End If
        Catch ex As Exception
            EventLog.WriteEntry(EventLogs.FenrirexCore, $"An error occurred loading program folder values. {ex}", EventLogEntryType.Warning, 2540)
        End Try
    End Sub
    Private Sub LoadLoggingSettings(path As String)
        Dim reg As New Registry(path)
        Try
            ' The null-conditional means a missing LoggingFolder keeps the value from an earlier
            ' key instead of throwing.
            Dim value = reg.GetValue("LoggingFolder", Microsoft.Win32.RegistryValueKind.String, Nothing)?.ToString
            If Not String.IsNullOrEmpty(value) Then
                LoggingFolder = value
            End If

            ' CBool turns Nothing or 0 into False and any other DWord into True.
            Dim newLoggingEnabled As Boolean = CBool(reg.GetValue("LoggingEnabled", Microsoft.Win32.RegistryValueKind.DWord, Nothing))
            Dim debugLoggingEnabled As Boolean = CBool(reg.GetValue("EnableDebugLogging", Microsoft.Win32.RegistryValueKind.DWord, Nothing))
            ' The flag is only ever raised, never lowered, so a 0 in the policy key cannot disable
            ' logging that the settings key enabled.
            If newLoggingEnabled OrElse debugLoggingEnabled Then LoggingEnabled = True

        Catch ex As Exception
            ' Failures while reading a path under Policies are swallowed without an event-log
            ' entry.
            If Not path.Contains("Policies") Then EventLog.WriteEntry(EventLogs.FenrirexCore, $"An error occurred loading logging values. {ex}", EventLogEntryType.Warning, 2538)
        End Try
    End Sub
    Private Sub LoadPolicyInfo(path As String)

        Dim reg As New Registry(path)
        ' A missing key returns at once, so every policy value keeps its default.
        If Not reg.KeyPathExists Then Exit Sub

        Dim refreshMinutes As Integer
        Dim radiusInteropTimeoutSeconds As Integer
        Dim pushWebProxyTimeoutSeconds As Integer
        Dim domainAccessTimeoutSeconds As Integer

        Try
            ' The list is split on commas, trimmed, lowercased, de-duplicated and validated. For
            ' example, " DC1.corp.local, dc1.corp.local ,," yields the single entry
            ' "dc1.corp.local" if that name is valid.
            Dim value As String = reg.GetValue("DomainGCs", Microsoft.Win32.RegistryValueKind.String, Nothing).ToString()
            Dim dnsList As New List(Of String)
            Dim dnsStrings = value.Split(","c)
            For Each str As String In dnsStrings
                Dim dns = str.Trim.ToLower
                If Not String.IsNullOrEmpty(dns) AndAlso Not dnsList.Contains(dns) Then
                    If Common.IsValidDnsName(dns) Then
                        dnsList.Add(dns)
                    Else
                        EventLog.WriteEntry(EventLogs.FenrirexCore, $"Invalid DNS entry for DomainGCs in registry: {dns}", EventLogEntryType.Warning, 2546)
                    End If
                End If
            Next
            ' An all-invalid or empty list leaves DomainGCs at its previous value instead of
            ' assigning an empty array.
            If dnsList.Count > 0 Then DomainGCs = dnsList.ToArray
        Catch ex As Exception
            EventLog.WriteEntry(EventLogs.FenrirexCore, $"An error occurred loading Global Catalog values. {ex}", EventLogEntryType.Warning, 2534)
        End Try

        Try
            Dim value As String = reg.GetValue("DomainDCs", Microsoft.Win32.RegistryValueKind.String, Nothing).ToString()
            Dim dnsList As New List(Of String)
            Dim dnsStrings = value.Split(","c)
            For Each str As String In dnsStrings
                Dim dns = str.Trim.ToLower
                If Not String.IsNullOrEmpty(dns) AndAlso Not dnsList.Contains(dns) Then
                    If Common.IsValidDnsName(dns) Then
                        dnsList.Add(dns.ToLower)
                    Else
                        EventLog.WriteEntry(EventLogs.FenrirexCore, $"Invalid DNS entry for DomainDCs in registry: {dns}", EventLogEntryType.Warning, 2537)
                    End If
                End If
            Next
            ' As with DomainGCs, the array is replaced only when at least one valid name survives.
            If dnsList.Count > 0 Then DomainDCs = dnsList.ToArray
        Catch ex As Exception
            EventLog.WriteEntry(EventLogs.FenrirexCore, $"An error occurred loading Domain Controller values. {ex}", EventLogEntryType.Warning, 2535)
        End Try

        Try
            ' The rule is: -1 keeps the current value, 0 becomes 60 minutes, and anything above
            ' 9999 is capped, so 20000 gives 9999 minutes.
            refreshMinutes = CType(reg.GetValue("DomainControllerRefreshTime", Microsoft.Win32.RegistryValueKind.DWord, 60), Integer)
            If refreshMinutes <> -1 Then
                'if the value is not set -1, use the default value
                If refreshMinutes = 0 Then refreshMinutes = 60
                If refreshMinutes > 9999 Then refreshMinutes = 9999
                DomainControllerRefreshTime = TimeSpan.FromMinutes(refreshMinutes)
            End If
        Catch ex As Exception
            EventLog.WriteEntry(EventLogs.FenrirexCore, $"An error occurred determining the Domain Controller Refresh Time. {ex}", EventLogEntryType.Warning, 2536)
        End Try

        Try
            ' This follows the same rule in seconds: -1 keeps the current value, 0 becomes 150,
            ' and 12000 is capped to 9999.
            radiusInteropTimeoutSeconds = CType(reg.GetValue("RadiusInteropTimeout", Microsoft.Win32.RegistryValueKind.DWord, 150), Integer)
            If radiusInteropTimeoutSeconds <> -1 Then
                'if the value is not set -1, use the default value
                If radiusInteropTimeoutSeconds = 0 Then radiusInteropTimeoutSeconds = 150
                If radiusInteropTimeoutSeconds > 9999 Then radiusInteropTimeoutSeconds = 9999
                RadiusInteropTimeout = TimeSpan.FromSeconds(radiusInteropTimeoutSeconds)
            End If
        Catch ex As Exception
            ' Event id 2497 is shared with the PushWebProxy failure below, so the message text is
            ' what tells the two apart.
            EventLog.WriteEntry(EventLogs.FenrirexCore, $"An error occurred determining the RadiusInterop Timeout. {ex}", EventLogEntryType.Warning, 2497)
        End Try

        Try
            ' This follows the same pattern: 0 becomes 120 seconds and values above 9999 are
            ' capped.
            pushWebProxyTimeoutSeconds = CType(reg.GetValue("PushWebProxyTimeout", Microsoft.Win32.RegistryValueKind.DWord, 120), Integer)
            If pushWebProxyTimeoutSeconds <> -1 Then
                'if the value is not set -1, use the default value
                If pushWebProxyTimeoutSeconds = 0 Then pushWebProxyTimeoutSeconds = 120
                If pushWebProxyTimeoutSeconds > 9999 Then pushWebProxyTimeoutSeconds = 9999
                PushWebProxyTimeout = TimeSpan.FromSeconds(pushWebProxyTimeoutSeconds)
            End If
        Catch ex As Exception
            EventLog.WriteEntry(EventLogs.FenrirexCore, $"An error occurred determining the PushWebProxy Timeout. {ex}", EventLogEntryType.Warning, 2497)
        End Try

        Try
            domainAccessTimeoutSeconds = CType(reg.GetValue("DomainAccessTimeout", Microsoft.Win32.RegistryValueKind.DWord, 15), Integer)
            ' There is no zero substitution here, so 0 yields a zero timeout. Values above 120 are
            ' capped, so 300 gives 120 seconds.
            If domainAccessTimeoutSeconds <> -1 Then
                'if the value is greater than 2 minutes, switch the value down to 2 minutes
                If domainAccessTimeoutSeconds > 120 Then
                    DomainAccessTimeout = TimeSpan.FromSeconds(120)
                Else
                    DomainAccessTimeout = TimeSpan.FromSeconds(domainAccessTimeoutSeconds)
                End If
            End If
        Catch ex As Exception
            ' Event id 2537 is also used for an invalid DomainDCs entry.
            EventLog.WriteEntry(EventLogs.FenrirexCore, $"An error occurred determining the Domain Access Timeout. {ex}", EventLogEntryType.Warning, 2537)
        End Try

    End Sub

End Class
