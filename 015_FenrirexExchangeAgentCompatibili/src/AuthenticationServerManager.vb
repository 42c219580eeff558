' Finds a reachable authentication server and sends HTTP requests to it, rediscovering and failing
' over when it stops answering. Candidate host names come from the policy or, when it lists none,
' from service connection points found through a global catalog. UpdateFenrirexServerStatusAsync
' races a probe of every candidate against an optional external access server, prefers an internal
' answer, and stores the winner's name, version, path and status. GetStatusAsync re-probes the
' stored server once its status is old enough, and ConnectToServerAsync calls it before each
' request. Failed requests, failed re-probes and adapter changes call Reset, which reloads the
' candidates and reruns the race. Both constructors block on the first race.
Imports Newtonsoft.Json.Linq
Imports System.DirectoryServices
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports System.Xml

Public Class AuthenticationServerManager

#Region "Class constants"

#Region "Log file name"
  ''' <summary>
  ''' The {0} placeholder is not filled in by this class; the string is handed as it stands to the
  ''' shared logfile factory in InitialiseLog.
  ''' </summary>
  Private Const LogfileName As String = "FenrirexAuthenticationServerManager-{0}.log"
#End Region

#Region "Minimum Rest Api version"
  ''' <summary>
  ''' Compared only in GetTokenUrlAsync, and stricter than the 5.0 threshold behind UseRestApi.
  ''' Example: a server reporting 5.0.1000 gets UseRestApi = True because 5.0.1000 &gt;= 5.0, yet
  ''' GetTokenUrlAsync still builds the GetToken.ashx form because 5.0.1000 &lt; 5.0.1100.
  ''' </summary>
  Private Const MinimumRestApiVersion As String = "5.0.1100"
#End Region

#End Region

#Region "Class variables"

#Region "Loggging"
  ''' <summary>
  ''' Set once per instance by InitialiseLog. Every method writes to it without a null check, so
  ''' InitialiseLog has to be the first step of each constructor.
  ''' </summary>
  Private _log As Logfile
#End Region

#Region "State variables"
  ''' <summary>
  ''' Used by GetStatusAsync only while the status is Offline. It is fixed here and not read from
  ''' the policy, unlike the refresh time used for Online and External.
  ''' </summary>
  Private ReadOnly _offlineStatusRefreshTime As TimeSpan = TimeSpan.FromSeconds(90)
  ''' <summary>
  ''' Written by UpdateFenrirexServerStatusAsync and Reset. GetStatusAsync reads it to choose the
  ''' refresh interval, ConnectToServerAsync refuses to send while it is Offline, and
  ''' GetIdentityServerBearerToken derives the token scope from it.
  ''' </summary>
  Private _status As AuthenticationServerStatus
  ''' <summary>
  ''' Date.MinValue means the status is stale. Date.Now minus MinValue is thousands of years, so the
  ''' next GetStatusAsync call always refreshes. Reset and the failover path both set it back to
  ''' MinValue for that reason.
  ''' </summary>
  Private _lastStatusUpdate As Date = Date.MinValue
  ''' <summary>
  ''' Names of the adapters last seen with status Up. It starts empty, so the first address change
  ''' event finds every Up adapter as new and calls Reset.
  ''' </summary>
  Private _availableAdapters As New List(Of String)

  ''' <summary>
  ''' The candidate server names probed by UpdateInternalServerStatusAsync.
  ''' LoadTargetAuthenticationServerNames appends to it, and GetTargetFenrirexServerNames hands out
  ''' this same list object.
  ''' </summary>
  Private _targetFenrirexServerNames As New List(Of String)
  ''' <summary>
  ''' Lifetime of the candidate list. An empty list is reloaded on every update regardless of this
  ''' value.
  ''' </summary>
  Private _targetFenrirexServerRefreshTime As TimeSpan = TimeSpan.FromHours(24)
  ''' <summary>
  ''' Starts at MinValue so that the first LoadTargetAuthenticationServerNames call treats the list
  ''' as expired.
  ''' </summary>
  Private _lastTargetFenrirexServerNamesRefresh As Date = Date.MinValue
  ''' <summary>
  ''' Shared, so every instance in the process serializes its directory searches in
  ''' GetServersFromAdAsync on this one object.
  ''' </summary>
  Private Shared ReadOnly _lock As New Object
  ''' <summary>
  ''' Per instance. Reset holds it for its whole rebuild, so a network event and a failed request
  ''' that both call Reset run their rebuilds one after the other. Monitor locks are re-entrant, so
  ''' a nested Reset on the same thread would not block.
  ''' </summary>
  Private ReadOnly _resetLock As New Object
#End Region

#Region "Bearer token"
  ''' <summary>
  ''' A JWT. Set by SetBearerToken, cleared by ValidateBearerToken when it has expired or its
  ''' subject no longer matches, and sent as the Authorization header by ConnectToServerAsync.
  ''' </summary>
  Private _bearerToken As String
  Private _bearerTokenSubject As String
#End Region

#Region "ASM Policy"
  ''' <summary>
  ''' Read from the policy loader in the first constructor or supplied by the caller in the second.
  ''' The constructors replace a zero OfflineAccessTimeout through it before anything else reads
  ''' that value.
  ''' </summary>
  Private _AsmPolicy As AuthenticationServerManagerPolicy
#End Region

#Region "Domain controller"
  ''' <summary>
  ''' May be Nothing only when the policy lists server names. GetGCsearcherAsync then returns no
  ''' searcher, and directory discovery is never reached.
  ''' </summary>
  Private _domainControllerManager As DomainControllerManager
#End Region

#End Region

#Region "Public properties"
#Region "ASM policy"
  ''' <summary>
  ''' Every policy value used after construction, including ports, timeouts and the external
  ''' address, is read through this property at the time of use.
  ''' </summary>
  Public ReadOnly Property AsmPolicy As AuthenticationServerManagerPolicy
    Get
      Return _AsmPolicy
    End Get
  End Property
#End Region

#Region "Fenrirex Servers"
  Private _CurrentFenrirexServer As String
  ''' <summary>
  ''' Host name of the selected server, exactly as it was probed, so it can carry a :port suffix
  ''' that GetServiceAddress handles in its colon branch. It is String.Empty while Reset rebuilds
  ''' and Nothing after an update that found no server.
  ''' </summary>
  Public ReadOnly Property CurrentFenrirexServer As String
    Get
      Return _CurrentFenrirexServer
    End Get
  End Property
#End Region

#Region "Fenrirex Server Version"
  Private _CurrentFenrirexServerVersion As String
  ''' <summary>
  ''' The version text returned by GetServerVersion, or this assembly's version for the localhost
  ''' shortcut. Both UpdateFenrirexServerStatusAsync and GetTokenUrlAsync parse it with New Version,
  ''' so it must be a dotted number with at least a major and a minor part.
  ''' </summary>
  Public ReadOnly Property CurrentFenrirexServerVersion As String
    Get
      Return _CurrentFenrirexServerVersion
    End Get
  End Property
#End Region

#Region "Current Server Path"
  Private _CurrentServerPath As String
  ''' <summary>
  ''' The folder under which GetServerVersion answered: ConnectionConstants.ServicesApiFolder or the
  ''' legacy wsapi.asmx/ folder. ConnectToServerAsync places it between the service address and the
  ''' relative path, except for .asmx and .ashx paths.
  ''' </summary>
  Public ReadOnly Property CurrentServerPath As String
    Get
      Return _CurrentServerPath
    End Get
  End Property
#End Region

#Region "UseRestApi"
  Private _UseRestApi As Boolean
  ''' <summary>
  ''' True when the server's version is 5.0 or later. ConnectToServerAsync then fetches a bearer
  ''' token before the first request that has none.
  ''' </summary>
  Public ReadOnly Property UseRestApi As Boolean
    Get
      Return _UseRestApi
    End Get
  End Property
#End Region

#End Region

#Region "Constructors"

  ''' <summary>
  ''' Loads the policy from its own loader, applies the same checks as the other constructor,
  ''' registers for address changes and blocks until the first server race has finished.
  ''' </summary>
  Public Sub New(domainControllerManager As DomainControllerManager)

    InitialiseLog()
    _log.AddHeader1("New AuthenticationServerManager (DomainControllerManager)")

    ' Runs after InitialiseLog because the policy object is given _log.
    GetPolicyFromRegistry()

    _domainControllerManager = domainControllerManager
    ' OfflineAccessTimeout is the per-server probe timeout in
    ' GetFirstValidServerFromWebServiceAsync and the usual refresh timeout in
    ' RefreshCurrentServerStatusAsync, so it gets a non-zero value before the first update uses
    ' it.
    If AsmPolicy.OfflineAccessTimeout.TotalSeconds = 0 Then
      'Set default to 30 seconds
      AsmPolicy.OfflineAccessTimeout = TimeSpan.FromSeconds(30)
    End If

    ' Without policy names, the candidates must come from the directory, which needs a
    ' DomainControllerManager. When one is present but not Online, Load is called now so that
    ' GetGlobalCatalogSearcher can work during the first update. When both are missing,
    ' construction fails with NullReferenceException.
    If AsmPolicy.FenrirexServerNames Is Nothing Then
      If _domainControllerManager Is Nothing Then
        Throw New NullReferenceException($"Both AuthenticationServerManagerPolicy.FenrirexServerNames and DomainControllerManager cannot be Nothing")
      ElseIf Not _domainControllerManager.Online Then
        _domainControllerManager.Load()
      End If
    End If

    If AsmPolicy.FenrirexServerNames Is Nothing Then
      _log.AddText($"Using policy FenrirexServerNames: Nothing", True, ".ctor")
    Else
      _log.AddText($"Using policy FenrirexServerNames: {AsmPolicy.FenrirexServerNames.Length} entries", True, ".ctor")
    End If
    _log.AddText($"FenrirexPort set to: {AsmPolicy.FenrirexServerPort}", True, ".ctor")
    _log.AddText($"FenrirexServerDisableSsl set to: {AsmPolicy.FenrirexServerDisableSsl}", True, ".ctor")
    _log.AddText($"FenrirexServerRefreshTime set to: {AsmPolicy.FenrirexServerRefreshTime.TotalMinutes} minutes", True, ".ctor")
    _log.AddText($"FenrirexServerAccessTimeout set to: {AsmPolicy.FenrirexServerAccessTimeout.TotalSeconds} seconds", True, ".ctor")
    _log.AddText($"ExternalAccessServerTimeout set to: {AsmPolicy.ExternalAccessServerTimeout.TotalSeconds} seconds", True, ".ctor")
    _log.AddText($"Using policy OfflineAccessTimeout: {AsmPolicy.OfflineAccessTimeout.TotalSeconds} seconds", True, ".ctor")
    _log.AddText($"Using policy DomainAccessTimeout: {AsmPolicy.DomainAccessTimeout.TotalSeconds} seconds", True, ".ctor")
    _log.AddText($"Using policy ExternalAccessServerAddress: {AsmPolicy.ExternalAccessServerAddress}", True, ".ctor")

    ' The handler is attached before the first update, so an address change during construction
    ' can already call Reset on a thread-pool thread.
    AddHandler NetworkChange.NetworkAddressChanged, AddressOf AddressChangedCallback
    ' Blocks until discovery and probing end. With directory discovery this can take up to two
    ' DomainAccessTimeout waits plus the probe race. GetResult rethrows any exception from the
    ' update itself, unwrapped.
    UpdateFenrirexServerStatusAsync().GetAwaiter.GetResult()

        _log.AddText("New AuthenticationServerManager Completed", True, ".ctor")
        _log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Same steps as the other constructor, but uses the supplied policy instead of loading one.
    ''' The policy must not be Nothing, because AsmPolicy is dereferenced straight away, and a zero
    ''' OfflineAccessTimeout is written back into the caller's object.
    ''' </summary>
    Public Sub New(policy As AuthenticationServerManagerPolicy, domainControllerManager As DomainControllerManager)

        InitialiseLog()
        _log.AddHeader1("New AuthenticationServerManager (AuthenticationServerManagerPolicy, DomainControllerManager)")

        _AsmPolicy = policy

        _domainControllerManager = domainControllerManager

        If AsmPolicy.OfflineAccessTimeout.TotalSeconds = 0 Then
            'Set default to 30 seconds
            AsmPolicy.OfflineAccessTimeout = TimeSpan.FromSeconds(30)
        End If

        If AsmPolicy.FenrirexServerNames Is Nothing Then
            If _domainControllerManager Is Nothing Then
                Throw New NullReferenceException($"Both AuthenticationServerManagerPolicy.FenrirexServerNames and DomainControllerManager cannot be Nothing")
            ElseIf Not _domainControllerManager.Online Then
                _domainControllerManager.Load()
            End If
        End If

        If AsmPolicy.FenrirexServerNames Is Nothing Then
            _log.AddText($"Using policy FenrirexServerNames: Nothing", True, ".ctor")
        Else
            _log.AddText($"Using policy FenrirexServerNames: {AsmPolicy.FenrirexServerNames.Length} entries", True, ".ctor")
        End If
        _log.AddText($"FenrirexPort set to: {AsmPolicy.FenrirexServerPort}", True, ".ctor")
        _log.AddText($"FenrirexServerDisableSsl set to: {AsmPolicy.FenrirexServerDisableSsl}", True, ".ctor")
        _log.AddText($"FenrirexServerRefreshTime set to: {AsmPolicy.FenrirexServerRefreshTime.TotalMinutes} minutes", True, ".ctor")
        _log.AddText($"FenrirexServerAccessTimeout set to: {AsmPolicy.FenrirexServerAccessTimeout.TotalSeconds} seconds", True, ".ctor")
        _log.AddText($"ExternalAccessServerTimeout set to: {AsmPolicy.ExternalAccessServerTimeout.TotalSeconds} seconds", True, ".ctor")
        _log.AddText($"Using policy OfflineAccessTimeout: {AsmPolicy.OfflineAccessTimeout.TotalSeconds} seconds", True, ".ctor")
        _log.AddText($"Using policy DomainAccessTimeout: {AsmPolicy.DomainAccessTimeout.TotalSeconds} seconds", True, ".ctor")
        _log.AddText($"Using policy ExternalAccessServerAddress: {AsmPolicy.ExternalAccessServerAddress}", True, ".ctor")

        AddHandler NetworkChange.NetworkAddressChanged, AddressOf AddressChangedCallback
        UpdateFenrirexServerStatusAsync().GetAwaiter.GetResult()

        _log.AddText("New AuthenticationServerManager Completed", True, ".ctor")
        _log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Builds a policy object around the log and lets its Load method fill it. The object replaces
    ''' _AsmPolicy as a whole.
    ''' </summary>
    Private Sub GetPolicyFromRegistry()
        Dim cls As New AuthenticationServerManagerPolicy(_log)
        cls.Load()
        _AsmPolicy = cls
    End Sub

#End Region

#Region "Public methods"
  ''' <summary>
  ''' Returns the live list rather than a copy. A caller that changes it changes the candidates for
  ''' the next probe, and a reload after 24 hours changes what the caller holds.
  ''' </summary>
  Public Function GetTargetFenrirexServerNames() As List(Of String)
    Return _targetFenrirexServerNames
  End Function

  ''' <summary>
  ''' Stores the token without inspecting it. The subject built here is what ValidateBearerToken
  ''' later compares with the token's sub claim. GetIdentityServerBearerToken calls this after a
  ''' successful token request.
  ''' </summary>
  Public Sub SetBearerToken(accountName As String, domain As String, bearerToken As String)
    _bearerToken = bearerToken
    _bearerTokenSubject = $"{domain}\{accountName}"
  End Sub

  ''' <summary>
  ''' Only checks presence. An expired token still counts until ValidateBearerToken runs at the next
  ''' request.
  ''' </summary>
  Public Function HasBearerToken() As Boolean
    Return Not String.IsNullOrEmpty(_bearerToken)
  End Function

  ''' <summary>
  ''' Forces a full rediscovery. Clearing the server and setting both timestamps to MinValue makes
  ''' LoadTargetAuthenticationServerNames treat the list as expired, so it clears and reloads it.
  ''' Setting Offline first means other threads see Offline rather than a half-rebuilt state until
  ''' the new race finishes.
  ''' </summary>
  Public Sub Reset()
    _log.AddHeader1("Reset")
    SyncLock _resetLock
      _CurrentFenrirexServer = String.Empty
      _lastTargetFenrirexServerNamesRefresh = Date.MinValue
      _lastStatusUpdate = Date.MinValue
      _status = AuthenticationServerStatus.Offline

      ' The whole update runs synchronously inside the lock. A second caller waits here and then
      ' runs its own complete update once the first has finished.
      UpdateFenrirexServerStatusAsync().GetAwaiter.GetResult()
    End SyncLock

        _log.AddText("Reset Completed", True, "Reset")
        _log.AddLineBlank()
    End Sub

  ''' <summary>
  ''' Resolves every candidate through DNS and returns the addresses as strings, in candidate order.
  ''' With remoteOnly, a name that exactly equals GetComputerFQDN is skipped; the comparison is
  ''' case-sensitive, so HOST.corp.local is not skipped when the FQDN is host.corp.local.
  ''' </summary>
  Public Function GetServerIpAddresses(Optional remoteOnly As Boolean = False) As List(Of String)
    _log.AddHeader1("GetServerIpAddresses")
    Dim addresses As New List(Of String)
    ' One Try wraps the whole loop. The first failed lookup ends it, and only the addresses
    ' gathered so far are returned.
    Try
      For Each authenticationServer As String In _targetFenrirexServerNames
        'If remoteOnly = true, skip the local computer
        If remoteOnly AndAlso authenticationServer = ActiveDirectoryTools.GetComputerFQDN Then
          _log.AddText($"Skipping local Fenrirex Server: {authenticationServer}", True, "GetServerIpAddresses")
          Continue For
        End If

        _log.AddText($"Processing Fenrirex Server: {authenticationServer}", True, "GetServerIpAddresses")

        ' One host can give several addresses, IPv4 and IPv6 alike. Duplicates across hosts are
        ' kept.
        For Each address As Net.IPAddress In Net.Dns.GetHostEntry(authenticationServer).AddressList
          _log.AddText($"- Resolved IP address: {address}", True, "GetServerIpAddresses")
          addresses.Add(address.ToString)
        Next
      Next
    Catch ex As Exception
      _log.AddText($"Unexpected error resolving Fenrirex Server IP addresses. {ex}", True, "GetServerIpAddresses")
    End Try
    _log.AddText($"Total Fenrirex Server IP addresses: {addresses.Count}", True, "GetServerIpAddresses")

    _log.AddLineBlank()
    Return addresses
  End Function

  ''' <summary>
  ''' Lets the Fenrirex servers (other than this computer) read this computer's event log: the
  ''' firewall rules of remote event log management (the RPC endpoint mapper, and the event log
  ''' service's dynamic RPC ports) allowed from the servers' addresses only, replacing earlier ones.
  ''' </summary>
  Public Sub ConfigureFirewallEventLogFromFenrirexServers()
    _log.AddHeader1("ConfigureFirewallEventLogFromFenrirexServers")

    ' Remote servers only, joined with commas for the rule's address list. An empty list joins to
    ' an empty string, so the method returns before any rule is written.
    Dim addresses As String = String.Join(",", GetServerIpAddresses(True))
    If String.IsNullOrEmpty(addresses) Then
      _log.AddText("No Fenrirex Server addresses: the firewall is left as it is.", True, "ConfigureFirewallEventLogFromFenrirexServers")
      Return
    End If
    Dim svchost As String = "%SystemRoot%\system32\svchost.exe"
    Dim description As String = "Allows the Fenrirex Authentication Servers to read this computer's event log."
    Dim rules As New Firewall()
    rules.AddApplicationRule("Fenrirex Remote Event Log Management (RPC)", Firewall.Action.Allow, addresses, Firewall.PortType.RPCDynamicPorts, "eventlog", svchost, description, "Fenrirex")
    rules.AddApplicationRule("Fenrirex Remote Event Log Management (RPC-EPMAP)", Firewall.Action.Allow, addresses, Firewall.PortType.RPCEndpointMapper, "RPCSS", svchost, description, "Fenrirex")
    _log.AddText($"Event log rules allow: {addresses}", True, "ConfigureFirewallEventLogFromFenrirexServers")
  End Sub
#End Region

#Region "Private methods"

#Region "Bearer token"
  ''' <summary>
  ''' Only reads the token's claims. The two checks are independent, and either one clears the
  ''' token, so the next step in ConnectToServerAsync requests a new one. A string that is not a JWT
  ''' makes the JwtSecurityToken constructor throw, which ConnectToServerAsync reports as 406.
  ''' </summary>
  Private Sub ValidateBearerToken()
    _log.AddHeader2("ValidateBearerToken")
    If Not String.IsNullOrEmpty(_bearerToken) Then
      Dim securityToken As New IdentityModel.Tokens.Jwt.JwtSecurityToken(_bearerToken)
      ' ValidTo is in UTC, so it is compared with UtcNow rather than local time.
      If Date.UtcNow >= securityToken.ValidTo Then
        _log.AddText($"Bearer token has expired.", True, "ValidateBearerToken")
        _bearerToken = Nothing
      End If
      If Not String.Equals(securityToken.Subject, _bearerTokenSubject, StringComparison.OrdinalIgnoreCase) Then
        _log.AddText($"Bearer token subject {securityToken.Subject} does not match existing token with subject {_bearerTokenSubject}.", True, "ValidateBearerToken")
        _bearerToken = Nothing
      End If
    End If
  End Sub

#End Region

#Region "LoadServers"

  ''' <summary>
  ''' Reloads the candidates when the list is older than _targetFenrirexServerRefreshTime or is
  ''' empty. Names come from the policy when it has any; otherwise they come from the directory,
  ''' with DomainAccessTimeout bounding each of the two directory steps. The list is cleared only
  ''' when it expired, and the new names are appended.
  ''' </summary>
  Private Sub LoadTargetAuthenticationServerNames()
    _log.AddHeader2("LoadTargetAuthenticationServerNames")

    _log.AddText($"_lastTargetFenrirexServerNamesRefresh: {_lastTargetFenrirexServerNamesRefresh.ToLongDateString} {_lastTargetFenrirexServerNamesRefresh.ToLongTimeString}", True, "LoadTargetAuthenticationServerNames")

    Dim listExpired As Boolean
    ' Example: at first use the last refresh is MinValue, so the difference is far larger than 24
    ' hours and listExpired becomes True.
    If Date.Now - _lastTargetFenrirexServerNamesRefresh >= _targetFenrirexServerRefreshTime Then
      _log.AddText($"TargetFenrirexServerNames list has expired. listExpired = True.", True, "LoadTargetAuthenticationServerNames")
      listExpired = True
    End If

    _log.AddText($"_targetFenrirexServerNames.Count: {_targetFenrirexServerNames.Count}", True, "LoadTargetAuthenticationServerNames")
    ' An empty list is reloaded on every call, even if it was refreshed moments ago. An update
    ' that found nothing therefore retries discovery on the next update.
    If listExpired OrElse _targetFenrirexServerNames.Count = 0 Then
      Dim targetFenrirexServerNames As New List(Of String)

      'Perform an ASM Policy check
      If AsmPolicy.FenrirexServerNames Is Nothing Then
        _log.AddText($"policy FenrirexServerNames is Nothing", True, "LoadTargetAuthenticationServerNames")

        'Find an existing Global Catalog searcher
        _log.AddText($"Finding a GCsearcher with a timeout of {AsmPolicy.DomainAccessTimeout.TotalSeconds} seconds ...", True, "LoadTargetAuthenticationServerNames")
        ' The searcher task is not cancelled on timeout. It keeps running in the background and
        ' its result is discarded.
        Dim getGcSearcherTask As Task(Of DirectorySearcher) = GetGCsearcherAsync()

        ' Wait returns False on timeout instead of throwing, which selects the first branch.
        If getGcSearcherTask.Wait(AsmPolicy.DomainAccessTimeout) = False Then
          _log.AddText($"GC searcher not found within allowed time period of {AsmPolicy.DomainAccessTimeout.TotalSeconds} seconds.", True, "LoadTargetAuthenticationServerNames")

        ElseIf getGcSearcherTask.Result Is Nothing Then
          _log.AddText($"GC searcher result is nothing.", True, "LoadTargetAuthenticationServerNames")

        Else
                    'Load all available MyID Authentication Servers from Active Directory
                    Try
            ' The token lets a timed-out directory search stop early. GetServersFromAdAsync checks
            ' it between results, not during a single FindAll or FindOne.
            Using tokenSource As New CancellationTokenSource

                        'Search the directory for Fenrirex Servers
                        Dim serversTask As Task(Of List(Of String)) =
                          GetServersFromAdAsync(getGcSearcherTask.Result, tokenSource.Token)

                        _log.AddText($"Starting LoadServersFromAD task with {AsmPolicy.DomainAccessTimeout.TotalSeconds} seconds timeout.", True, "LoadTargetAuthenticationServerNames")

                        ' On timeout the search is cancelled and the list stays empty. A FindAll
                        ' already in progress still finishes before the cancellation is seen.
                        If serversTask.Wait(AsmPolicy.DomainAccessTimeout) = False Then
                tokenSource.Cancel()
                _log.AddText($"No Fenrirex Servers were found within allowed time period of {AsmPolicy.DomainAccessTimeout.TotalSeconds} seconds.", True, "LoadTargetAuthenticationServerNames")

              ElseIf serversTask.Result Is Nothing Then
                _log.AddText($"No Fenrirex Servers were found.", True, "LoadTargetAuthenticationServerNames")

              Else
                ' GetServersFromAdAsync returns Nothing after an error or a cancellation and a
                ' list, possibly empty, otherwise. Both Nothing and an empty list leave no
                ' candidates.
                targetFenrirexServerNames = serversTask.Result
                _log.AddText($"The following Fenrirex Servers were found: {String.Join(",", targetFenrirexServerNames)}", True, "LoadTargetAuthenticationServerNames")

              End If
            End Using
          Catch ex As Exception
            ' Catches errors from the waits as well, such as an AggregateException from a faulted
            ' search task.
            _log.AddText($"Error: Searching failed on Global Catalog. {Common.GetNestedExceptionMessage(ex)}", True, "LoadTargetAuthenticationServerNames")
          End Try
        End If

      Else
        _log.AddText($"Skipping Authentication Server detection via Active Directory. Using the server names specified in the GPO.", True, "LoadTargetAuthenticationServerNames")
        _log.AddText($"policy FenrirexServerNames: {String.Join(",", AsmPolicy.FenrirexServerNames)}", True, "LoadTargetAuthenticationServerNames")
        ' Policy names are taken as written, with no DNS lookup or probe at this point. They can
        ' include a :port suffix, which GetServiceAddress honours.
        targetFenrirexServerNames.AddRange(AsmPolicy.FenrirexServerNames)

      End If

      ' An empty result is logged as a warning to the event log, and the list is still updated
      ' below.
      If targetFenrirexServerNames.Count = 0 Then
        EventLog.WriteEntry(EventLogs.FenrirexCore, "No MyID Authentication Servers could be found.", EventLogEntryType.Warning, 2543)
        _log.AddText($"No Fenrirex Authentication Servers could be found on the network.", True, "LoadTargetAuthenticationServerNames")

      Else
        Dim builder As New StringBuilder
        _log.AddText($"Target Fenrirex servers found: {targetFenrirexServerNames.Count}", True, "LoadTargetAuthenticationServerNames")
        ' Numbering starts at 1 for the log text, so the list is indexed with i - 1.
        For i As Integer = 1 To targetFenrirexServerNames.Count
          builder.AppendLine($"Target Fenrirex Server #{i}: {targetFenrirexServerNames(i - 1)}")
        Next
        _log.AddText($"{builder}", True, "LoadTargetAuthenticationServerNames")

        EventLog.WriteEntry(EventLogs.FenrirexCore, $"Available MyID Authentication Servers:{vbCrLf}{builder}", EventLogEntryType.Information, 1772)
      End If

      ' Only an expired list is cleared. When the list was merely empty there is nothing to
      ' remove, and the new names are added below either way.
      If listExpired Then
        _log.AddText($"Clearing the expired contents from _targetFenrirexServerNames.", True, "LoadTargetAuthenticationServerNames")
        _targetFenrirexServerNames.Clear()
      End If

      ' Appended without removing duplicates.
      _targetFenrirexServerNames.AddRange(targetFenrirexServerNames)
      ' Set even when nothing was found. The empty-list check above still forces another attempt
      ' on the next call.
      _lastTargetFenrirexServerNamesRefresh = Date.Now
    End If

        _log.AddText("LoadFenrirexServers Completed.", True, "LoadTargetAuthenticationServerNames")
        _log.AddLineBlank()
    End Sub

#End Region

#Region "GetServiceAddress"
    Public Function GetServiceAddress(serverType As AuthenticationServerType, serverName As String, Optional folder As String = ConnectionConstants.Services) As String
        _log.AddHeader1("GetServiceAddress")
        _log.AddText($"Received values          serverType: {serverType}", True, "GetServiceAddress")
        _log.AddText($"                         serverName: {serverName}", True, "GetServiceAddress")
        _log.AddText($"                             folder: {folder}", True, "GetServiceAddress")

        Dim serviceAddress As String
        If String.IsNullOrEmpty(serverName) Then
            serviceAddress = String.Empty
        Else
            ' A name that carries its own port always uses https, and FenrirexServerPort and
            ' FenrirexServerDisableSsl are ignored. Only port 443 is dropped from the URL.
            If serverName.Contains(":") Then
                ' An IdentityServer request to exactly localhost:44304 maps to a fixed local
                ' address; the folder is still appended below.
                If serverType = AuthenticationServerType.IdentityServer And serverName = "localhost:44304" Then
                    _log.AddText($"Is development environment and servername is localhost:44304. Returning https://localhost:44369/", True, "GetServiceAddress")
                    serviceAddress = "https://localhost:44369/"
                ElseIf serverName.Split(":"c)(1) = "443" Then
                    ' The :443 suffix is dropped because it is the default for https.
                    serviceAddress = $"https://{serverName.Split(":"c)(0)}/"
                Else
                    serviceAddress = $"https://{serverName}/"
                End If
            Else
                ' With no port in the name, the policy port applies. Zero means the scheme's
                ' default port.
                Dim port As Integer = AsmPolicy.FenrirexServerPort

                ' For an Integer, Nothing is 0, so this reads "port is not zero". With a debugger
                ' attached, identity server requests switch to ConnectionConstants.IdpSslPort,
                ' while web service requests keep the policy port.
                If serverType = AuthenticationServerType.IdentityServer And port <> Nothing And Debugger.IsAttached Then
                    _log.AddText($"Debugger is attached and port is non zero equal to {port}. Changing port to {ConnectionConstants.IdpSslPort}", True, "GetServiceAddress")
                    port = ConnectionConstants.IdpSslPort
                End If

                If AsmPolicy.FenrirexServerDisableSsl Then
                    ' Port 0 or the scheme's own port constant leaves the port out of the URL; any
                    ' other value is written after the host.
                    If port = 0 OrElse port = ConnectionConstants.HttpPort Then
                        serviceAddress = $"http://{serverName}/"
                    Else
                        serviceAddress = $"http://{serverName}:{port}/"
                    End If
                Else
                    If port = 0 OrElse port = ConnectionConstants.HttpsPort Then
                        serviceAddress = $"https://{serverName}/"
                    Else
                        serviceAddress = $"https://{serverName}:{port}/"
                    End If
                End If
            End If

            ' The trailing slash lets callers append names such as connect/windows/token or
            ' GetServerVersion directly.
            serviceAddress = $"{serviceAddress}{folder}/"
        End If
        Return serviceAddress
    End Function
#End Region


#Region "Network status change"

  ''' <summary>
  ''' Runs on a thread-pool thread for every address change. It keeps _availableAdapters equal to
  ''' the set of adapters that are Up and calls Reset only when that set changes. An adapter that
  ''' stays Up but gets a new IP address causes no Reset.
  ''' </summary>
  Private Sub AddressChangedCallback(ByVal sender As Object, ByVal e As EventArgs)

    _log.AddHeader2("AddressChangedCallback")
    ' One snapshot of all interfaces, used for both the removal pass and the status pass.
    Dim netCard As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces
    Dim adapterStatusChange As Boolean = False
    _log.AddText($"A network change event was detected. Determining if network adapter status has changed.", True, "AddressChangedCallback")

    Try
      'Loop now to see if the network hardware configuration has changed
      _log.AddText($"Logging network status for {netCard.Length} adapters with available adapter cache count {_availableAdapters.Count}.", True, "AddressChangedCallback")
      ' Iterates over a copy, because removing entries from _availableAdapters while enumerating
      ' it would throw InvalidOperationException.
      Dim initialAdapters As New List(Of String)(_availableAdapters)

      'Check if a device has been disconnected
      For Each initialAdapter In initialAdapters
        ' Adapters are matched by name only. A cached adapter missing from the snapshot counts as
        ' removed.
        Dim adapterIsFound As Boolean = False
        For Each n As NetworkInterface In netCard
          If n.Name = initialAdapter Then
            adapterIsFound = True
            Exit For
          End If
        Next
        If Not adapterIsFound Then
          _log.AddText($"Available adapter {initialAdapter} has been removed. Status change is true.", True, "AddressChangedCallback")
          _availableAdapters.Remove(initialAdapter)
          adapterStatusChange = True
        End If
      Next

      'Check for any new devices or any device that has been changed to Up
      For Each n As NetworkInterface In netCard
        _log.AddText($"Interface ""{n.Name}"": {n.OperationalStatus}", True, "AddressChangedCallback")
        ' Example: the cache holds Ethernet and Wi-Fi. Ethernet now reports Down, so it is
        ' removed; a new Up adapter named VPN is added. Either change sets adapterStatusChange. An
        ' adapter that is down and not cached is ignored.
        If _availableAdapters.Contains(n.Name) Then
          'The adapter is already available but it is now down
          If n.OperationalStatus <> OperationalStatus.Up Then
            _log.AddText($"Status change: Removing Interface ""{n.Name}""", True, "AddressChangedCallback")
            _availableAdapters.Remove(n.Name)
            adapterStatusChange = True
          End If
        Else
          'The adapter is new and up
          If n.OperationalStatus = OperationalStatus.Up Then
            _log.AddText($"Status change: Add Interface ""{n.Name}""", True, "AddressChangedCallback")
            _availableAdapters.Add(n.Name)
            adapterStatusChange = True
          End If
        End If
      Next

    Catch ex As Exception
      ' An error leaves whatever the loops had already changed. If a change was recorded before
      ' the error, Reset still runs below.
      _log.AddText($"An unexpected error occurred during a network change event.{vbCrLf}{ex}", True, "AddressChangedCallback")
    End Try

    If adapterStatusChange Then
      _log.AddText($"Network adapter status has changed. Available network adapter count is: " & _availableAdapters.Count, True, "AddressChangedCallback")
      _log.AddText($"Calling Reset()", True, "AddressChangedCallback")
      ' Reset blocks this callback thread until the new race has finished, so the status logged
      ' next is the new one.
      Reset()
      _log.AddText($"Fenrirex Authentication Server Status: {_status}", True, "AddressChangedCallback")
      If _status <> AuthenticationServerStatus.Offline Then
        _log.AddText($"Current Fenrirex Server: {CurrentFenrirexServer}", True, "AddressChangedCallback")
      End If
      _log.AddText($"AddressChangedCallback complete.", True, "AddressChangedCallback")

    Else
      _log.AddText($"No change in network adapters status.", True, "AddressChangedCallback")
    End If

        _log.AddLineBlank()
    End Sub

#End Region

#Region "Initialise log"
  ''' <summary>
  ''' Creates the event log source under Application when it is missing, then obtains the shared
  ''' logfile once per instance. Any failure is written to the event log and rethrown as
  ''' ApplicationException, which aborts the constructor.
  ''' </summary>
  Private Sub InitialiseLog()

    Try
      If Not EventLog.SourceExists(EventLogs.FenrirexCore) Then
        EventLog.CreateEventSource(EventLogs.FenrirexCore, "Application")
      End If

      ' Both constructors call this, but each instance only fetches and labels its logfile once.
      If _log Is Nothing Then
        _log = Singleton.Instance.GetLogfile(LogfileName, False)
        _log.AddHeader1("Fenrirex Authentication Server Manager Log")
        _log.AddText($"   LoggingFolder    : {_log.LogFilePath}", True, "InitialiseLog")
        _log.AddLineBlank()
      End If

    Catch ex As Exception
      EventLog.WriteEntry(EventLogs.FenrirexCore, $"An unexpected error occurred initialising the log file.{vbCrLf}{ex.Message}", EventLogEntryType.Error, 3509)
      Throw New ApplicationException($"An unexpected error occurred initialising the log file.", ex)
    End Try

  End Sub
#End Region

#End Region

#Region "Update статус"

  ''' <summary>
  ''' Reloads the candidates, then starts the internal probe and the external probe together. An
  ''' internal answer wins as soon as it arrives and cancels the external probe. An external answer
  ''' is only recorded, because the loop still waits for the internal probe. Example: the external
  ''' probe answers first and the internal probe then returns empty, giving status External.
  ''' </summary>
  Private Async Function UpdateFenrirexServerStatusAsync() As Task
    _log.AddHeader2("UpdateFenrirexServerStatusAsync")

    _log.AddText($"Loading list of possible Fenrirex Authentication Servers", True, "UpdateFenrirexServerStatusAsync")
    LoadTargetAuthenticationServerNames()

    Using tokenSource As New CancellationTokenSource
      Dim internalServer As ServerTestResult = ServerTestResult.EmptyResult
      Dim externalServer As ServerTestResult = ServerTestResult.EmptyResult
      Dim tasks As New List(Of Task(Of ServerTestResult))

      _log.AddText($"Calling UpdateInternalServerStatusAsync()", True, "UpdateFenrirexServerStatusAsync")
      ' This probe takes no token. The loop below waits for it in every case, so it always runs to
      ' completion.
      Dim internalTask = UpdateInternalServerStatusAsync()

      _log.AddText($"Calling UpdateExternalServerStatusAsync()", True, "UpdateFenrirexServerStatusAsync")
      ' Only the external probe shares tokenSource, so only it can be cancelled by an internal
      ' win.
      Dim externalTask = UpdateExternalServerStatusAsync(tokenSource)

      'Here we construct the collection in a debugger friendly way,
      'whereby we can see the task id's at runtime
      _log.AddText($"Adding Server Tasks to task list", True, "UpdateFenrirexServerStatusAsync")
      tasks.Add(internalTask)
      tasks.Add(externalTask)

      ' Each completed task is removed from the list, so WhenAny never returns the same task
      ' twice.
      While tasks.Count > 0
        Dim currentTask = Await Task.WhenAny(tasks.ToArray()).ConfigureAwait(False)
        ' The task has already completed, so GetResult returns its value at once or rethrows its
        ' original exception.
        Dim result = currentTask.GetAwaiter.GetResult()

        _log.AddText($"Remove completed task.", True, "UpdateFenrirexServerStatusAsync")
        tasks.Remove(currentTask)

        'We need to perform a preference on internal server over external
        If currentTask Is internalTask Then
          _log.AddText($"Internal task completed.", True, "UpdateFenrirexServerStatusAsync")
          'the internal server name validates as valid

          If Not String.IsNullOrEmpty(result.Server) Then
            internalServer = result

            'internalServer is the highest priority
            If tasks.Count > 0 Then
              ' Reached only while the external probe is still running. If it has already
              ' finished, the loop ends once the list is empty.
              _log.AddText($"Found internal server. Cancelling external server task.", True, "UpdateFenrirexServerStatusAsync")
              tokenSource.Cancel()
              Exit While
            End If
          End If
        Else
          _log.AddText($"External task completed.", True, "UpdateFenrirexServerStatusAsync")
          'This is the external server
          If Not String.IsNullOrEmpty(result.Server) Then
            externalServer = result
            _log.AddText($"Found external server.", True, "UpdateFenrirexServerStatusAsync")
          End If
        End If

      End While

      ' Internal is checked first, so an internal server beats an external one whatever order they
      ' finished in.
      If Not String.IsNullOrEmpty(internalServer.Server) Then
        _status = AuthenticationServerStatus.Online
        _CurrentFenrirexServer = internalServer.Server
        _CurrentFenrirexServerVersion = internalServer.Version
        _CurrentServerPath = internalServer.Path
        ' Example: version 5.2.1 gives True and version 4.9 gives False. An empty version, or one
        ' with only a major part such as 5, makes New Version throw and the update fail.
        _UseRestApi = New Version(CurrentFenrirexServerVersion) >= New Version(5, 0)

        _log.AddText($"Internal server {internalServer} found.", True, "UpdateFenrirexServerStatusAsync")
        EventLog.WriteEntry(EventLogs.FenrirexCore, $"An Fenrirex Authentication Server was located and is currently working Online.{vbCrLf}Using Server: {internalServer}", EventLogEntryType.Information, 1870)

      ElseIf Not String.IsNullOrEmpty(externalServer.Server) Then
        _status = AuthenticationServerStatus.External
        _CurrentFenrirexServer = externalServer.Server
        _CurrentFenrirexServerVersion = externalServer.Version
        _CurrentServerPath = externalServer.Path
        _UseRestApi = New Version(CurrentFenrirexServerVersion) >= New Version(5, 0)

        _log.AddText($"External server {externalServer} found.", True, "UpdateFenrirexServerStatusAsync")
        EventLog.WriteEntry(EventLogs.FenrirexCore, $"An Fenrirex Authentication Server could not be located and an External Access Server is being used.{vbCrLf}Using External Access Server: {externalServer}", EventLogEntryType.Information, 1871)
      Else
        ' Nothing here is handled like the String.Empty that Reset sets, because every later check
        ' uses IsNullOrEmpty.
        _status = AuthenticationServerStatus.Offline
        _CurrentFenrirexServer = Nothing
        _CurrentFenrirexServerVersion = Nothing
        _CurrentServerPath = Nothing
        _UseRestApi = False
        _log.AddText($"No server could be found.", True, "UpdateFenrirexServerStatusAsync")
        EventLog.WriteEntry(EventLogs.FenrirexCore, "An Fenrirex Authentication Server could not be located and is currently working Offline.", EventLogEntryType.Information, 1872)
      End If

    End Using

    ' Set on every outcome, including Offline. An Offline result is therefore retried 90 seconds
    ' later through GetStatusAsync, not on every call.
    _lastStatusUpdate = Date.Now
    _log.AddText($"New Status: {_status}", True, "UpdateFenrirexServerStatusAsync")
    _log.AddLineBlank()
  End Function

#End Region


#Region "GetStatusAsync"
  ''' <summary>
  ''' Refreshes only when the stored status has aged past its interval, then returns _status as it
  ''' stands after any refresh. No lock is taken here, so two callers that both see an expired
  ''' status each run a refresh.
  ''' </summary>
  Public Async Function GetStatusAsync() As Task(Of AuthenticationServerStatus)
    _log.AddHeader1("GetStatusAsync")
    _log.AddText($"CurrentStatus: {_status}", True, "GetStatusAsync")
    _log.AddText($"Last status update: {_lastStatusUpdate.ToLongDateString} {_lastStatusUpdate.ToLongTimeString}", True, "GetStatusAsync")

    Dim hasExpired As Boolean
    ' Offline status is retried every 90 seconds. A working server is only rechecked after the
    ' policy FenrirexServerRefreshTime. A _lastStatusUpdate of Date.MinValue always counts as
    ' expired.
    If _status = AuthenticationServerStatus.Offline Then
      _log.AddText($"_offlineStatusRefreshTime: {_offlineStatusRefreshTime.TotalSeconds} seconds", True, "GetStatusAsync")
      ' Example: Offline and last updated 100 seconds ago gives 100 >= 90, so the status is
      ' refreshed now.
      hasExpired = Date.Now - _lastStatusUpdate >= _offlineStatusRefreshTime
    Else
      _log.AddText($"FenrirexServerRefreshTime: {AsmPolicy.FenrirexServerRefreshTime.TotalMinutes} minutes", True, "GetStatusAsync")
      hasExpired = Date.Now - _lastStatusUpdate >= AsmPolicy.FenrirexServerRefreshTime
    End If
    _log.AddText($"hasExpired: {hasExpired}", True, "GetStatusAsync")

    If hasExpired Then
      _log.AddText($"Calling RefreshCurrentServerStatusAsync()", True, "GetStatusAsync")
      ' The refresh may call Reset, which can change _status, so the value returned below is read
      ' after it.
      Await RefreshCurrentServerStatusAsync().ConfigureAwait(False)
    End If

    _log.AddText($"Returning: {_status}", True, "GetStatusAsync")
    _log.AddLineBlank()
    Return _status

  End Function

#End Region

#Region "GetTokenUrlAsync"
    ''' <summary>
    ''' Returns the relative token path for one product, choosing the old or new form by server
    ''' version. The .ashx form skips CurrentServerPath in ConnectToServerAsync; the other form is
    ''' placed after it. Example: PinGrid on a 5.2 server with useGridTextFormat gives
    ''' GetToken?type=pingrid&amp;format=txt.
    ''' </summary>
    Public Async Function GetTokenUrlAsync(prod As ApplicationProviderLibraries, useGridTextFormat As Boolean) As Task(Of String)
        _log.AddHeader2("GetTokenUrlAsync")
        _log.AddText("Received Values                 prod: " & prod.ToString(), True, "GetTokenUrlAsync")

        ' Awaited first so that the version read below reflects any refresh or Reset it triggers.
        Dim status = Await GetStatusAsync()
        Dim tokenUrl As String
        ' With no current server the version is empty and becomes 0.0, which is below the minimum,
        ' so the .ashx form is returned.
        Dim serverVersion = If(String.IsNullOrEmpty(CurrentFenrirexServerVersion), New Version(), New Version(CurrentFenrirexServerVersion))
        _log.AddText($"Server version is: {serverVersion} and status is: {status}.", True, "GetTokenUrlAsync")

        Dim restApiVersion = New Version(MinimumRestApiVersion)
        _log.AddText($"restApiVersion: {restApiVersion}", True, "GetTokenUrlAsync")

        ' Example: 4.8.2 and 5.0.1000 both give the .ashx form, while 5.0.1100 and later give the
        ' other form.
        If serverVersion < restApiVersion Then
            _log.AddText("Building version 4 URL for product " & prod.ToString(), True, "GetTokenUrlAsync")
            Select Case prod
                Case ApplicationProviderLibraries.PinGrid
                    tokenUrl = "GetToken.ashx?type=pingrid"
                Case ApplicationProviderLibraries.PinPass
                    tokenUrl = "GetToken.ashx?type=pinpass"
                Case ApplicationProviderLibraries.PinPhrase
                    tokenUrl = "GetToken.ashx?type=pinphrase"
                Case Else
                    'Return nothing
                    tokenUrl = String.Empty
            End Select
        Else
            _log.AddText("Building version 5 URL for product " & prod.ToString(), True, "GetTokenUrlAsync")
            Select Case prod
                Case ApplicationProviderLibraries.PinGrid
                    tokenUrl = "GetToken?type=pingrid"
                Case ApplicationProviderLibraries.PinPass
                    tokenUrl = "GetToken?type=pinpass"
                Case ApplicationProviderLibraries.PinPhrase
                    tokenUrl = "GetToken?type=pinphrase"
                Case Else
                    'Return nothing
                    tokenUrl = String.Empty
            End Select
        End If

        ' Only PinGrid takes the format parameter. For any other product the flag is ignored, and
        ' an unknown product stays an empty string.
        If prod = ApplicationProviderLibraries.PinGrid Then
            If useGridTextFormat Then
                tokenUrl &= "&format=txt"
            End If
        End If

    _log.AddText($"Returning URL: {tokenUrl}", True, "GetTokenUrlAsync")
    Return tokenUrl

  End Function

#End Region

#Region "UpdateInternalServerStatusAsync"

  ''' <summary>
  ''' Returns the first available server name with a version higher than minimumVersion and its version
  ''' </summary>
  ''' <returns></returns>
  Private Async Function UpdateInternalServerStatusAsync() As Task(Of ServerTestResult)

    ' Returns the first candidate that answers GetServerVersion, or an empty result when none does
    ' or when there are no candidates.
    _log.AddHeader2("UpdateInternalServerStatusAsync")

    'Copy the current temporary server list
    'This stores all the possible Authentication Servers on the network
    'This may include servers with the incorrect version or the server may be offline.
    'The servers are checked to match the criteria.
    Dim targetServers As New List(Of String)
    ' The list is copied so that a reload of _targetFenrirexServerNames during the probes does not
    ' change the set being tested.
    targetServers.AddRange(_targetFenrirexServerNames)
    _log.AddText($"Fenrirex Servers Count: {targetServers.Count}", True, "UpdateInternalServerStatusAsync")

    Dim internalServer As ServerTestResult = ServerTestResult.EmptyResult

    Try
      'This is where we try to detect the internal servers
      'This is the preferred method to find the closes server to our client

      If targetServers.Count > 0 Then

        'If there is only one server and it is named localhost then assume that
        'we want to use localhost as the server
        If targetServers.Count = 1 AndAlso targetServers(0).ToLower = "localhost" Then
          ' A single candidate named localhost, in any case, is used without a probe. Its version
          ' is this assembly's version, so UseRestApi follows that. A list such as localhost plus
          ' another name is probed normally.
          Dim result As New ServerTestResult
          result.Server = "localhost"
          result.Path = ConnectionConstants.ServicesApiFolder
          result.Version = GetType(AuthenticationServerManager).Assembly.GetName.Version.ToString
          internalServer = result
        Else
          _log.AddText($"Trying to find best valid server using web service", True, "UpdateInternalServerStatusAsync")
          ' The winner is whichever candidate answers first, not the first in list order.
          internalServer = Await GetFirstValidServerFromWebServiceAsync(targetServers).ConfigureAwait(False)
        End If

      End If

    Catch ex As Exception
      ' Any error leaves EmptyResult, so the race in UpdateFenrirexServerStatusAsync falls through
      ' to the external result.
      _log.AddText($"Error updating internal server status: {ex}", True, "UpdateInternalServerStatusAsync")
    End Try

    _log.AddText($"Returning internal server name: {internalServer}", True, "UpdateInternalServerStatusAsync")
    _log.AddLineBlank()
    Return internalServer

  End Function

#End Region

#Region "UpdateExternalServerStatusAsync"
  ''' <summary>
  ''' Probes the configured external access server with ExternalAccessServerTimeout and the shared
  ''' token. It returns the probe result only when that names a server.
  ''' </summary>
  Private Async Function UpdateExternalServerStatusAsync(tokenSource As CancellationTokenSource) As Task(Of ServerTestResult)

    _log.AddHeader2("UpdateExternalServerStatusAsync")

    Try

      ' With no external address configured, this probe contributes nothing, and only an internal
      ' answer can bring the manager online.
      If String.IsNullOrEmpty(AsmPolicy.ExternalAccessServerAddress) Then
        _log.AddText($"External Access Server not configured", True, "UpdateExternalServerStatusAsync")
      Else
        _log.AddText($"Trying to find best valid server using External Access Server: {AsmPolicy.ExternalAccessServerAddress}", True, "UpdateExternalServerStatusAsync")

        'Use the external access server to find the internal Fenrirex Servers
        Dim result As ServerTestResult =
          Await TestWebServiceAsync(AsmPolicy.ExternalAccessServerAddress,
                                    AsmPolicy.ExternalAccessServerTimeout,
                                    tokenSource.Token).ConfigureAwait(False)

        ' TestWebServiceAsync turns its own failures, cancellation included, into a result with an
        ' empty Server, so this check decides success.
        If Not String.IsNullOrEmpty(result.Server) Then
          _log.AddText($"Found external server: {result}", True, "UpdateExternalServerStatusAsync")
          Return result
        End If
      End If

    Catch ex As TaskCanceledException
      ' Reached when the token is cancelled in a way TestWebServiceAsync does not handle itself.
      _log.AddText($"External Access Server Task was cancelled. Returning nothing.", True, "UpdateExternalServerStatusAsync")
    End Try

    Return Nothing

  End Function

#End Region

#Region "RefreshCurrentServerStatusAsync"

  ''' <summary>
  ''' Re-probes only the current server and refreshes the timestamp on success. With no current
  ''' server, a failed probe or any exception, it calls Reset, which runs a full rediscovery. A
  ''' success does not update the stored version or path.
  ''' </summary>
  Private Async Function RefreshCurrentServerStatusAsync() As Task
    _log.AddHeader2("RefreshCurrentServerStatusAsync")

    Using tokenSource As New CancellationTokenSource
      Try

        _log.AddText($"CurrentFenrirexServer: {CurrentFenrirexServer}", True, "RefreshCurrentServerStatusAsync")
        _log.AddText($"ExternalAccessServerAddress: {AsmPolicy.ExternalAccessServerAddress}", True, "RefreshCurrentServerStatusAsync")

        Dim timeout As TimeSpan

        ' The external timeout applies only when the current server is the external access server,
        ' comparing the host part of the policy address without case. Example: an address of
        ' gateway:8443 and a current server of Gateway match. Every other server uses
        ' OfflineAccessTimeout.
        If Not String.IsNullOrEmpty(AsmPolicy.ExternalAccessServerAddress) AndAlso
           Not String.IsNullOrEmpty(CurrentFenrirexServer) AndAlso
           AsmPolicy.ExternalAccessServerAddress.Split(":")(0).ToLower = CurrentFenrirexServer.ToLower Then
          _log.AddText($"timeout set to ExternalAccessServerTimeout value: {AsmPolicy.ExternalAccessServerTimeout.TotalSeconds} seconds.", True, "RefreshCurrentServerStatusAsync")
          timeout = AsmPolicy.ExternalAccessServerTimeout
        Else
          _log.AddText($"timeout set to OfflineAccessTimeout value: {AsmPolicy.OfflineAccessTimeout.TotalSeconds} seconds.", True, "RefreshCurrentServerStatusAsync")
          timeout = AsmPolicy.OfflineAccessTimeout
        End If

        ' Reached when the last update found nothing, so a full rediscovery replaces a probe.
        If String.IsNullOrEmpty(CurrentFenrirexServer) Then
          _log.AddText($"Calling Reset as there is no current server.", True, "RefreshCurrentServerStatusAsync")
          Reset()

        ElseIf CurrentFenrirexServer.ToLower = "localhost" Then
          ' A localhost server is never probed; only its age is refreshed.
          _log.AddText($"Current server is localhost, returning date and version without testing web service.", True, "RefreshCurrentServerStatusAsync")
          'When Fenrirex Servers run as a windows service on the same device as the client,
          '   we are loading with localhost or 127.0.0.1 hosts for the CurrentFenrirexServer
          _lastStatusUpdate = Date.Now
        Else
          _log.AddText($"Calling TestWebServiceAsync({CurrentFenrirexServer}, {timeout.TotalSeconds})", True, "RefreshCurrentServerStatusAsync")
          Dim result As ServerTestResult =
            Await TestWebServiceAsync(CurrentFenrirexServer, timeout, tokenSource.Token).ConfigureAwait(False)
          _log.AddText($"result: {result}", True, "RefreshCurrentServerStatusAsync")

          ' An empty Server means the probe failed.
          If String.IsNullOrEmpty(result.Server) Then
            _log.AddText($"Calling Reset()", True, "RefreshCurrentServerStatusAsync")
            Reset()
          Else
            ' Only the timestamp changes; the version and path found by the last full update stay
            ' in place.
            _lastStatusUpdate = Date.Now
          End If
        End If

      Catch ex As Exception
        ' Any error is logged to both the logfile and the event log and treated like a failed
        ' probe.
        _log.AddText($"Error: {ex}", True, "RefreshCurrentServerStatusAsync")
        EventLog.WriteEntry(EventLogs.FenrirexCore, $"Failed to refresh status for the current Authentication Server: {CurrentFenrirexServer}{vbCrLf}{ex.Message}", EventLogEntryType.Error, 3856)
        Reset()
      End Try

    End Using
    _log.AddText($"RefreshCurrentServerStatus Completed", True, "RefreshCurrentServerStatusAsync")
    _log.AddLineBlank()

  End Function

#End Region

#Region "GetDataFromServerAsync"
  ''' <summary>
  ''' GET with no credentials, a text result and the policy timeout. The Nothing passed for
  ''' useBase64 becomes False.
  ''' </summary>
  Public Async Function GetDataFromServerAsync(uriRelativePathAndQuery As String) As Task(Of ServerResponse)

    Return Await ConnectToServerWithFailoverAsync(uriRelativePathAndQuery,
                                              Nothing,
                                              Nothing,
                                              Nothing,
                                              Nothing,
                                              Nothing).ConfigureAwait(False)

  End Function

    ''' <summary>
    ''' GET whose successful body is returned as base64, for binary responses.
    ''' </summary>
    Public Async Function GetDataFromServerAsync(uriRelativePathAndQuery As String, useBase64 As Boolean) As Task(Of ServerResponse)

        Return Await ConnectToServerWithFailoverAsync(uriRelativePathAndQuery,
                                                      Nothing,
                                                      Nothing,
                                                      Nothing,
                                                      Nothing,
                                                      useBase64).ConfigureAwait(False)

    End Function

    ''' <summary>
    ''' GET with the caller's account, which goes both to the HTTP client and to any bearer token
    ''' request.
    ''' </summary>
    Public Async Function GetDataFromServerAsync(uriRelativePathAndQuery As String, accountName As String, domain As String, password As String) As Task(Of ServerResponse)

        Return Await ConnectToServerWithFailoverAsync(uriRelativePathAndQuery,
                                              Nothing,
                                              accountName,
                                              domain,
                                              password,
                                              Nothing).ConfigureAwait(False)

    End Function

    ''' <summary>
    ''' With keyValues Nothing no content is built, so ConnectToServerAsync sends a GET rather than
    ''' an empty POST. Otherwise the pairs are sent form-encoded with the caller's timeout.
    ''' </summary>
    Public Async Function PostDataToServerAsync(uriRelativePathAndQuery As String,
                                                keyValues As IEnumerable(Of KeyValuePair(Of String, String)),
                                                timeout As TimeSpan) As Task(Of ServerResponse)

        If keyValues Is Nothing Then
            Return Await ConnectToServerWithFailoverAsync(uriRelativePathAndQuery,
                                                      Nothing,
                                                      Nothing,
                                                      Nothing,
                                                      Nothing,
                                                      False,
                                                      timeout).ConfigureAwait(False)
        Else
            Return Await ConnectToServerWithFailoverAsync(uriRelativePathAndQuery,
                                                      New FormUrlEncodedContent(keyValues),
                                                      Nothing,
                                                      Nothing,
                                                      Nothing,
                                                      False,
                                                      timeout).ConfigureAwait(False)
        End If

    End Function

    ''' <summary>
    ''' Form POST with no credentials and the policy timeout. As in the other overloads, Nothing
    ''' pairs give a GET.
    ''' </summary>
    Public Async Function PostDataToServerAsync(uriRelativePathAndQuery As String,
                                                keyValues As IEnumerable(Of KeyValuePair(Of String, String))) As Task(Of ServerResponse)

        If keyValues Is Nothing Then
            Return Await ConnectToServerWithFailoverAsync(uriRelativePathAndQuery,
                                                      Nothing,
                                                      Nothing,
                                                      Nothing,
                                                      Nothing,
                                                      Nothing).ConfigureAwait(False)
        Else
            Return Await ConnectToServerWithFailoverAsync(uriRelativePathAndQuery,
                                                      New FormUrlEncodedContent(keyValues),
                                                      Nothing,
                                                      Nothing,
                                                      Nothing,
                                                      Nothing).ConfigureAwait(False)
        End If

    End Function

    ''' <summary>
    ''' Form POST with the caller's account and the policy timeout. Nothing pairs give a GET.
    ''' </summary>
    Public Async Function PostDataToServerAsync(uriRelativePathAndQuery As String,
                                                keyValues As IEnumerable(Of KeyValuePair(Of String, String)),
                                                accountName As String,
                                                domain As String,
                                                password As String) As Task(Of ServerResponse)

        If keyValues Is Nothing Then
            Return Await ConnectToServerWithFailoverAsync(uriRelativePathAndQuery,
                                                      Nothing,
                                                      accountName,
                                                      domain,
                                                      password,
                                                      Nothing).ConfigureAwait(False)
        Else
            Return Await ConnectToServerWithFailoverAsync(uriRelativePathAndQuery,
                                                      New FormUrlEncodedContent(keyValues),
                                                      accountName,
                                                      domain,
                                                      password,
                                                      Nothing).ConfigureAwait(False)
        End If

    End Function

    ''' <summary>
    ''' Form POST with the caller's account and timeout. Nothing pairs give a GET.
    ''' </summary>
    Public Async Function PostDataToServerAsync(uriRelativePathAndQuery As String,
                                                keyValues As IEnumerable(Of KeyValuePair(Of String, String)),
                                                accountName As String,
                                                domain As String,
                                                password As String,
                                                timeout As TimeSpan) As Task(Of ServerResponse)

        If keyValues Is Nothing Then
            Return Await ConnectToServerWithFailoverAsync(uriRelativePathAndQuery,
                                                      Nothing,
                                                      accountName,
                                                      domain,
                                                      password,
                                                      Nothing,
                                                      timeout).ConfigureAwait(False)
        Else
            Return Await ConnectToServerWithFailoverAsync(uriRelativePathAndQuery,
                                                      New FormUrlEncodedContent(keyValues),
                                                      accountName,
                                                      domain,
                                                      password,
                                                      Nothing,
                                                      timeout).ConfigureAwait(False)
        End If

    End Function

    ''' <summary>
    ''' Sends caller-built content as it stands. Nothing content gives a GET.
    ''' </summary>
    Public Async Function PostContentToServerAsync(uriRelativePathAndQuery As String,
                                                   httpContent As HttpContent,
                                                   accountName As String,
                                                   domain As String,
                                                   password As String) As Task(Of ServerResponse)

        Return Await ConnectToServerWithFailoverAsync(uriRelativePathAndQuery,
                                                      httpContent,
                                                      accountName,
                                                      domain,
                                                      password,
                                                      Nothing).ConfigureAwait(False)

    End Function

#End Region

#Region "PostObjectToServerAsync"
  ''' <summary>
  ''' Serializes content with Json.NET's default settings and posts it as UTF-8 application/json. A
  ''' Nothing object serializes to the text null, so a POST is still sent.
  ''' </summary>
  Public Async Function PostObjectToServerAsync(Of T As Class)(
                                                uriRelativePathAndQuery As String,
                                                content As Object,
                                                accountName As String,
                                                domain As String,
                                                password As String) As Task(Of ServerResponse)

    'Json converter
    Dim payload = JsonConvert.SerializeObject(content)

    'Encoding

    Dim jsonContent As New StringContent(payload,
                                         Encoding.UTF8,
                                         "application/json")

    Return Await ConnectToServerWithFailoverAsync(uriRelativePathAndQuery,
                                                  jsonContent,
                                                  accountName,
                                                  domain,
                                                  password,
                                                  Nothing).ConfigureAwait(False)
  End Function
#End Region

#Region "ConnectToServerWithFailoverAsync"

  ''' <summary>
  ''' Makes one attempt on the current server. On failure it calls Reset and retries once, only if
  ''' the rediscovery chose a different server. Example: server A fails and Reset picks B, so B is
  ''' tried, and if B fails too the status is marked stale. If Reset picks A again, or finds
  ''' nothing, the first failure is returned.
  ''' </summary>
  Private Async Function ConnectToServerWithFailoverAsync(uriRelativePathAndQuery As String,
                                                         content As HttpContent,
                                                         accountName As String,
                                                         domain As String,
                                                         password As String,
                                                         useBase64 As Boolean,
                                                         Optional timeout As TimeSpan? = Nothing) As Task(Of ServerResponse)

        _log.AddHeader2("ConnectToServerWithFailoverAsync")
        _log.AddText($"Received Values     accountName: {accountName}", True, "ConnectToServerWithFailoverAsync")
        _log.AddText($"                         domain: {domain}", True, "ConnectToServerWithFailoverAsync")
        _log.AddText($"                       password: {Logfile.FormatPassword(password, "")}", True, "ConnectToServerWithFailoverAsync")
        _log.AddText($"        uriRelativePathAndQuery: {uriRelativePathAndQuery}", True, "ConnectToServerWithFailoverAsync")
        _log.AddText($"                      useBase64: {useBase64}", True, "ConnectToServerWithFailoverAsync")

        ' Checked before any network or status work.
        If String.IsNullOrEmpty(uriRelativePathAndQuery) Then
            Throw New ArgumentException("Argument can not be nothing", uriRelativePathAndQuery)
        End If
        ' Captured before the attempt. The first attempt's own status check can switch servers, so
        ' the comparison below is against the server seen on entry.
        Dim tempServer As String = CurrentFenrirexServer

        ' A missing timeout means the caller gave none. The policy FenrirexServerAccessTimeout
        ' then applies to both the first attempt and the retry.
        If timeout Is Nothing Then
            ' Example: a GET overload passes no timeout, so both attempts use
            ' FenrirexServerAccessTimeout.
            timeout = AsmPolicy.FenrirexServerAccessTimeout
        End If

        _log.AddText($"Attempt initial connection to Fenrirex Authentication Server: {CurrentFenrirexServer}", True, "ConnectToServerWithFailoverAsync")
        Dim serverResult As ServerResponse = Await ConnectToServerAsync(uriRelativePathAndQuery,
                                                                          content,
                                                                          accountName,
                                                                          domain,
                                                                          password,
                                                                          useBase64,
                                                                          timeout.Value).ConfigureAwait(False)
        ' Success is False for an Offline manager, for any non-2xx status and for exceptions
        ' alike. A 404, for instance, also triggers Reset and rediscovery.
        If Not serverResult.Success Then
            _log.AddText($"The initial connection request failed. Resetting the Authentication Server information.", True, "ConnectToServerWithFailoverAsync")
            _log.AddText($"Calling Reset()", True, "ConnectToServerWithFailoverAsync")
            Reset()

            _log.AddText($"CurrentFenrirexServer: {CurrentFenrirexServer}", True, "ConnectToServerWithFailoverAsync")
            _log.AddText($"tempServer: {tempServer}", True, "ConnectToServerWithFailoverAsync")
            If CurrentFenrirexServer = tempServer Then
                _log.AddText($"The retry server is the same as the initial server, the request will not be retried.", True, "ConnectToServerWithFailoverAsync")
                _log.AddText($"Setting lastStatusUpdate set to minimum", True, "ConnectToServerWithFailoverAsync")
                ' Rediscovery returned the same server, so no retry is made. The status is marked
                ' stale so that the next GetStatusAsync probes again.
                _lastStatusUpdate = Date.MinValue
            Else
                ' Nothing or an empty name means the rediscovery left the manager Offline, so
                ' there is nowhere to retry.
                If String.IsNullOrEmpty(CurrentFenrirexServer) Then
                    _log.AddText($"No server was found after the reset. Status: {_status}", True, "ConnectToServerWithFailoverAsync")
                Else
                    _log.AddText($"Attempt retry connection to Fenrirex Authentication Server: {CurrentFenrirexServer}", True, "ConnectToServerWithFailoverAsync")
                    serverResult = Await ConnectToServerAsync(uriRelativePathAndQuery,
                                                    content,
                                                    accountName,
                                                    domain,
                                                    password,
                                                    useBase64,
                                                    timeout.Value).ConfigureAwait(False)
                    ' Marked stale so that the next request probes the server again before
                    ' trusting it.
                    If Not serverResult.Success Then
                        _log.AddText($"Setting lastStatusUpdate set to minimum", True, "ConnectToServerWithFailoverAsync")
                        _lastStatusUpdate = Date.MinValue
                    End If
                End If
            End If
        End If
        Return serverResult

    End Function

#End Region

#Region "ConnectToServerAsync"
  ''' <summary>
  ''' Checks the status, builds the absolute URI, obtains a bearer token when needed, sends GET or
  ''' POST and maps the outcome to a ServerResponse. Errors raised on this side set their own status
  ''' codes: 204 when Offline, 409 for AggregateException, 408 for TaskCanceledException and 406 for
  ''' anything else, including token failures.
  ''' </summary>
  Private Async Function ConnectToServerAsync(uriRelativePathAndQuery As String,
                                              content As HttpContent,
                                              accountName As String,
                                              domain As String,
                                              password As String,
                                              useBase64 As Boolean,
                                              timeout As TimeSpan) As Task(Of ServerResponse)

    _log.AddHeader2("ConnectToServerAsync")

    ' The presence of content alone decides POST versus GET.
    Dim isPost As Boolean = content IsNot Nothing
    If isPost Then
      _log.AddText($"Found key pair values. Using POST.", True, "ConnectToServerAsync")
    End If

    Dim serverResult As New ServerResponse
    serverResult.StatusCode = Nothing
    serverResult.Result = Nothing

    ' GetStatusAsync may refresh or call Reset. For that reason CurrentFenrirexServer and
    ' CurrentServerPath are read only after it returns.
    Await GetStatusAsync().ConfigureAwait(False)

    ' Returns without a network call. Failover then calls Reset, which may bring a server back.
    If _status = AuthenticationServerStatus.Offline Then
      _log.AddText($"Unable to build a URI as ASM is offline and there is no valid server name.", True, "ConnectToServerAsync")
      _log.AddText($"A url could not be built. Current status: {_status}", True, "ConnectToServerAsync")
      serverResult.Success = False
      serverResult.Result = $"Authentication Server Manager is currently offline."
      serverResult.StatusCode = HttpStatusCode.NoContent
      _log.AddLineBlank()
      Return serverResult
    End If

    Dim requestUri As String
    ' Example: GetToken.ashx?type=pinpass becomes the service address followed directly by that
    ' path. GetToken?type=pinpass becomes the service address, then CurrentServerPath, then the
    ' path.
    If uriRelativePathAndQuery.Contains(".asmx") OrElse uriRelativePathAndQuery.Contains(".ashx") Then
      requestUri = $"{GetServiceAddress(AuthenticationServerType.WebService, CurrentFenrirexServer, ConnectionConstants.Services)}{uriRelativePathAndQuery}"
    Else
      requestUri = $"{GetServiceAddress(AuthenticationServerType.WebService, CurrentFenrirexServer, ConnectionConstants.Services)}{CurrentServerPath}{uriRelativePathAndQuery}"
    End If
    _log.AddText($"Connecting to URI: {requestUri}", True, "ConnectToServerAsync")

    ' A string that cannot be parsed makes the Uri constructor throw outside the Try below, so
    ' that exception reaches the caller.
    If New Uri(requestUri).IsAbsoluteUri Then
      _log.AddText($"IsAbsoluteUri: True", True, "ConnectToServerAsync")
      Dim response As HttpResponseMessage = Nothing

      Try

        ' May clear the stored token, which makes the next check fetch a new one with the caller's
        ' account.
        ValidateBearerToken()
        'If REST and no bearer token, obtain now.
        If UseRestApi And String.IsNullOrEmpty(_bearerToken) Then
          ' A failed token request throws and is reported through the general catch as 406. In
          ' that case no request is sent to CurrentFenrirexServer.
          Await GetIdentityServerBearerToken(accountName, domain, password, timeout)
        End If

        ' A client is obtained for each call with the caller's account and this call's timeout.
        Dim client As HttpClient =
          HttpUtil.Create(False, False, True, True, accountName, domain, password, Nothing).GetHttpClient(timeout)

        ' Authorization is set or cleared on every call, so no header from an earlier call is
        ' relied on.
        If Not String.IsNullOrEmpty(_bearerToken) Then
          _log.AddText($"Adding bearer token to request.", True, "ConnectToServerAsync")
          client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", _bearerToken)
        Else
          client.DefaultRequestHeaders.Authorization = Nothing
        End If

        If isPost Then
          _log.AddText($"Calling PostAsync", True, "ConnectToServerAsync")
          'This is a POST with key value pairs to the sever
          response = Await client.PostAsync(requestUri, content).ConfigureAwait(False)
        Else
          _log.AddText($"Calling GetAsync", True, "ConnectToServerAsync")
          response = Await client.GetAsync(requestUri).ConfigureAwait(False)
        End If
        _log.AddText($"response: {response}", True, "ConnectToServerAsync")

        ' A non-2xx status keeps the server's code and reason phrase; the body is not read in that
        ' case.
        serverResult.StatusCode = response.StatusCode
        _log.AddText($"IsSuccessStatusCode: {response.IsSuccessStatusCode}", True, "ConnectToServerAsync")
        serverResult.Success = response.IsSuccessStatusCode
        If response.IsSuccessStatusCode Then
          ' Base64 lets a binary body travel in the string Result without loss.
          If useBase64 Then
            _log.AddText($"Http status OK, getting return stream as base64 encoded", True, "ConnectToServerAsync")
            Dim responseArray As Byte() = Await response.Content.ReadAsByteArrayAsync.ConfigureAwait(False)
            serverResult.Result = Convert.ToBase64String(responseArray)
          Else
            _log.AddText($"Http status OK, getting return stream", True, "ConnectToServerAsync")
            serverResult.Result = Await response.Content.ReadAsStringAsync.ConfigureAwait(False)
          End If
        Else
          ' Only the reason phrase is kept, so callers cannot see an error body.
          serverResult.Result = response.ReasonPhrase
        End If
      Catch ae As AggregateException
        ' Mapped to 409 Conflict, which the server did not send.
        EventLog.WriteEntry(EventLogs.FenrirexCore, $"Failed to connect to the Authentication Server: {Common.GetNestedExceptionMessage(ae)}", EventLogEntryType.Error, 3860)
        _log.AddText($"Failed to connect to the Authentication Server.", True, "ConnectToServerAsync")
        _log.AddText($"System.AggregateException: {Common.GetNestedExceptionMessage(ae)}", True, "ConnectToServerAsync")
        serverResult.Success = False
        serverResult.Result = ae.Message
        serverResult.StatusCode = HttpStatusCode.Conflict
      Catch tcex As TaskCanceledException
        ' A client timeout surfaces as TaskCanceledException and is mapped to 408 RequestTimeout.
        EventLog.WriteEntry(EventLogs.FenrirexCore, $"The connection timed out to the Authentication Server: {CurrentFenrirexServer}", EventLogEntryType.Error, 3861)
        _log.AddText($"The connection timed out to the Authentication Server: {CurrentFenrirexServer}", True, "ConnectToServerAsync")
        _log.AddText($"TaskCanceledException: {tcex.Message}", True, "ConnectToServerAsync")
        serverResult.Success = False
        serverResult.Result = tcex.Message
        serverResult.StatusCode = HttpStatusCode.RequestTimeout
      Catch ex As Exception
        ' Covers token request failures, JWT parse errors and other unexpected errors. The inner
        ' message is preferred when there is one, and the code is 406 NotAcceptable.
        serverResult.Success = False
        If ex.InnerException Is Nothing Then
          EventLog.WriteEntry(EventLogs.FenrirexCore, $"An unexpected error occurred connecting to the Authentication Server: {ex.Message}", EventLogEntryType.Error, 3862)
          _log.AddText($"An unexpected error occurred connecting to the Authentication Server: {ex}", True, "ConnectToServerAsync")
          serverResult.Result = ex.Message
        Else
          EventLog.WriteEntry(EventLogs.FenrirexCore, $"An error occurred connecting to the Authentication Server: {ex.InnerException.Message}", EventLogEntryType.Error, 3863)
          _log.AddText($"An error occurred connecting to the Authentication Server: {ex}", True, "ConnectToServerAsync")
          serverResult.Result = ex.InnerException.Message
        End If

        serverResult.StatusCode = HttpStatusCode.NotAcceptable
      Finally
        ' Runs after the body has already been read into Result, so disposing here loses nothing.
        _log.AddText($"Disposing http response message.", True, "ConnectToServerAsync")
        response?.Dispose()
      End Try
    Else
      _log.AddText($"IsAbsoluteUri: False", True, "ConnectToServerAsync")
      _log.AddText($"Unable to build a valid absolute URI: {requestUri}", True, "ConnectToServerAsync")
    End If

    _log.AddText($"response StatusCode: {serverResult.StatusCode}", True, "ConnectToServerAsync")
    _log.AddText($"response Success: {serverResult.Success}", True, "ConnectToServerAsync")
    _log.AddText($"response Result: {serverResult.Result}", True, "ConnectToServerAsync")
    _log.AddLineBlank()
    Return serverResult

  End Function
#End Region

#Region "GetIdentityServerBearerToken"

  ''' <summary>
  ''' Posts a client_credentials request to the identity server's connect/windows/token endpoint
  ''' with the caller's account and stores the access_token on success. Any failure throws, and
  ''' ConnectToServerAsync reports it as 406 without sending the original request.
  ''' </summary>
  Private Async Function GetIdentityServerBearerToken(accountName As String, domain As String, password As String, timeout As TimeSpan) As Task

    _log.AddHeader2("GetIdentityServerBearerToken")

    _log.AddText($"Received Values          accountName: {accountName}", True, "GetIdentityServerBearerToken")
    _log.AddText($"                              domain: {domain}", True, "GetIdentityServerBearerToken")
    _log.AddText($"                            password: {Logfile.FormatPassword(password, "")}", True, "GetIdentityServerBearerToken")

    Dim client As HttpClient =
      HttpUtil.Create(False, False, True, True, accountName, domain, password, Nothing).GetHttpClient(timeout)

    'Check the response for XML or JSON, should always be JSON for this API
    Dim key As String = "access_token"
    Dim url As String = $"{GetServiceAddress(AuthenticationServerType.IdentityServer, CurrentFenrirexServer, ConnectionConstants.Idp)}connect/windows/token"
    _log.AddText($"Using url {url}", True, "GetIdentityServerBearerToken")

    ' Online asks for the rest_api scope and External for rest_api_external. Any other status
    ' sends an empty scope.
    Dim targetServer As String = String.Empty
    If _status = AuthenticationServerStatus.Online Then
      targetServer = "rest_api"
    End If
    If _status = AuthenticationServerStatus.External Then
      targetServer = "rest_api_external"
    End If

    Dim parameterData As New Dictionary(Of String, String)
    parameterData.Add("grant_type", "client_credentials")
    parameterData.Add("scope", targetServer)

    Using parameterContent As New FormUrlEncodedContent(parameterData)

      Using response As HttpResponseMessage = Await client.PostAsync(url, parameterContent).ConfigureAwait(False)

        _log.AddText($"IsSuccessStatusCode: {response.IsSuccessStatusCode}", True, "GetIdentityServerBearerToken")

        ' Read before the status check. On success, a body that is not JSON makes JObject.Parse
        ' throw, and a missing access_token key makes ToString fail. Both exceptions propagate to
        ' the caller.
        Dim rawResponse As String = Await response.Content.ReadAsStringAsync.ConfigureAwait(False)

        If response.IsSuccessStatusCode Then
          SetBearerToken(accountName, domain, JObject.Parse(rawResponse)(key).ToString())
        Else
          Throw New Exception($"Unable to authenticate. Got status code: {response.StatusCode}")
        End If
      End Using
    End Using

  End Function

#End Region

#Region "GetGCsearcherAsync"

  ''' <summary>
  ''' Runs the blocking GetGlobalCatalogSearcher on the thread pool so that the caller's Wait can
  ''' time out. Returns Nothing when there is no manager or the call throws.
  ''' </summary>
  Private Async Function GetGCsearcherAsync() As Task(Of DirectorySearcher)

    _log.AddHeader2("GetGCsearcherAsync")

    Dim searcher As DirectorySearcher = Nothing
    If _domainControllerManager Is Nothing Then
      _log.AddText($"DomainControllerManager is nothing, unable to get AD searcher.", True, "GetGCsearcherAsync")

    Else

      Try
        searcher = Await Task.Run(Function() _domainControllerManager.GetGlobalCatalogSearcher()).ConfigureAwait(False)

        If String.IsNullOrEmpty(_domainControllerManager.CurrentGCName) Then
          _log.AddText($"Found Global Catalog server: None", True, "GetGCsearcherAsync")
        Else
          _log.AddText($"Found Global Catalog server: {_domainControllerManager.CurrentGCName}", True, "GetGCsearcherAsync")
        End If

      Catch ex As Exception
        _log.AddText($"Error geting GC Searcher: {ex}", True, "GetGCsearcherAsync")

      End Try
    End If

    _log.AddLineBlank()
    Return searcher

  End Function


#End Region

#Region "GetServersFromADAsync"

  ''' <summary>
  ''' Two directory passes. The first finds service connection points carrying the
  ''' AuthenticationServerObjectGuid keyword with a version 5.x or 4.x description. The second looks
  ''' up the computer object behind each one and collects its dNSHostName. It returns Nothing after
  ''' an error or cancellation, and a possibly empty list otherwise.
  ''' </summary>
  Private Async Function GetServersFromAdAsync(searcher As DirectorySearcher,
                                               cancelToken As CancellationToken) As Task(Of List(Of String))

    _log.AddHeader2("GetServersFromAdAsync")

    Dim resolvedServers As New List(Of String)
    Dim servers As New List(Of String)
    Dim resultDN As String
    Dim listIndex As Integer = 1

    ' The searcher object is changed in place: its loaded properties and filter are overwritten
    ' here and again before the second pass.
    searcher.PropertiesToLoad.Add("distinguishedName")
    _log.AddText($"Locating version 5.x and 4.x Authentication Servers", True, "GetServersFromAdAsync")

    ' One OR filter covers both major versions, so a single FindAll returns servers of either
    ' version.
    searcher.Filter = $"(|(&(objectClass=serviceConnectionPoint)(keywords={ConnectionConstants.AuthenticationServerObjectGuid})(description=Version\3d5.*))(&(objectClass=serviceConnectionPoint)(keywords={ConnectionConstants.AuthenticationServerObjectGuid})(description=Version\3d4.*)))"
    _log.AddText($"Search Filter: {searcher.Filter}", True, "GetServersFromAdAsync")

    Try
      _log.AddText($"Searching for Service Connection Points...", True, "GetServersFromAdAsync")
      ' FindAll blocks, so it runs on the thread pool under the shared lock, and every instance in
      ' the process waits its turn for the directory.
      Await Task.Run(Sub()
                       'Use SyncLock to ensure only one thread can access the AD searcher
                       SyncLock _lock
                         Using resultCol As SearchResultCollection = searcher.FindAll
                           _log.AddText($"Searching complete. Number of objects found: {resultCol.Count}", True, "GetServersFromAdAsync")

                           For Each sr As SearchResult In resultCol
                             ' A cancellation requested after a timeout stops the loop here,
                             ' between results. The exception is caught below by one of the two
                             ' handlers, and the method returns Nothing.
                             cancelToken.ThrowIfCancellationRequested()
                             ' Removing CN=FenrirexServer, from the service connection point's DN
                             ' leaves the DN of the computer object used in the second search.
                             resultDN = sr.Properties("distinguishedName")(0).ToString.Replace("/", "\/")
                             _log.AddText($"Search Result Item #{listIndex}: {resultDN}", True, "GetServersFromAdAsync")

                             ' Example: CN=FenrirexServer,CN=SRV1,OU=Servers,DC=corp,DC=local
                             ' becomes CN=SRV1,OU=Servers,DC=corp,DC=local, the computer's DN. A
                             ' DN without that prefix is kept unchanged.
                             resolvedServers.Add(resultDN.Replace("CN=FenrirexServer,", ""))
                             listIndex += 1
                           Next
                         End Using
                       End SyncLock
                     End Sub).ConfigureAwait(False)

      'Now loop through all the DN entries and find the A records
      If resolvedServers IsNot Nothing AndAlso resolvedServers.Count > 0 Then
        'Cleanup the previous search results
        SyncLock _lock
          ' The second pass runs on the current thread, not inside Task.Run, and still holds the
          ' shared lock while it uses the searcher.
          _log.AddText($"Cleaning up searcher...", True, "GetServersFromAdAsync")
          searcher.PropertiesToLoad.Clear()
          searcher.PropertiesToLoad.Add("dNSHostName")
          _log.AddText($"Clean up complete.", True, "GetServersFromAdAsync")
          _log.AddText($"Processing server Distinguished Names...", True, "GetServersFromAdAsync")

          'Find the A record DNS hostname
          For Each resolvedServer As String In resolvedServers
            ' Each lookup targets exactly one computer by its DN.
            searcher.Filter = $"(&(objectClass=computer)(distinguishedName={resolvedServer}))"
            _log.AddText($"Search Filter: {searcher.Filter}", True, "GetServersFromAdAsync")

            ' Checked before each lookup, so cancellation can stop the pass between computers.
            cancelToken.ThrowIfCancellationRequested()
            ' FindOne returns Nothing when no computer matches, and that entry is skipped.
            Dim computerSearchResult = searcher.FindOne

            If computerSearchResult Is Nothing Then
              _log.AddText($"Computer object was NOT found.", True, "GetServersFromAdAsync")
            Else
              _log.AddText($"Computer object was found.", True, "GetServersFromAdAsync")
              Dim resultHost As String
              Try
                ' A computer without dNSHostName makes the index throw. The error is caught, and
                ' only that entry is skipped.
                resultHost = computerSearchResult.Properties("dNSHostName")(0).ToString
                _log.AddText($"Found Fenrirex server: {resultHost}", True, "GetServersFromAdAsync")
                servers.Add(resultHost)
              Catch ex As Exception
                _log.AddText($"Unable to access dNSHostName: {ex.Message}", True, "GetServersFromAdAsync")
              End Try

            End If
          Next
          _log.AddText($"Servers count: {servers.Count}", True, "GetServersFromAdAsync")
        End SyncLock
      End If
    Catch tcex As TaskCanceledException
      _log.AddText($"Caught TaskCanceledException. Cancellation was requested. Returning nothing.", True, "GetServersFromAdAsync")
      Return Nothing
    Catch ex As Exception
      _log.AddText($"Error: {ex}", True, "GetServersFromAdAsync")
      Return Nothing
    End Try

        _log.AddText($"LoadServers Completed", True, "GetServersFromAdAsync")
        _log.AddLineBlank()
        ' May be empty when connection points were found but no host names resolved. The caller
        ' treats that the same as Nothing.
        Return servers

    End Function

#End Region

#Region "GetFirstValidServerFromWebServiceAsync"
  ''' <summary>
  ''' Concurrently tests each server waiting for the first valid result to be returned
  ''' </summary>
  ''' <param name="servers"></param>
  ''' <returns></returns>
  Private Async Function GetFirstValidServerFromWebServiceAsync(servers As List(Of String)) As Task(Of ServerTestResult)

    ' Starts a probe of every server at once, each with OfflineAccessTimeout and one shared token,
    ' and returns the first result that names a server. When every probe fails, it waits for the
    ' slowest one and returns an empty result.
    _log.AddHeader2("GetFirstValidServerFromWebServiceAsync")

    If servers Is Nothing Then
      Throw New ArgumentNullException("servers")
    End If

    _log.AddText($"Server count: {servers.Count}", True, "GetFirstValidServerFromWebServiceAsync")
    Dim validServer As ServerTestResult = ServerTestResult.EmptyResult

    Dim tasks As New List(Of Task(Of ServerTestResult))

    Using tokenSource As New CancellationTokenSource

      For Each server As String In servers
        _log.AddText($"Testing server: {server}", True, "GetFirstValidServerFromWebServiceAsync")

        ' Each probe may make two requests, the current and the legacy one, so a failing server
        ' can take longer than one timeout.
        Dim pTask As Task(Of ServerTestResult) = TestWebServiceAsync(server, AsmPolicy.OfflineAccessTimeout, tokenSource.Token)
        tasks.Add(pTask)
      Next

      While tasks.Count > 0
        'Get the next task that completes
        'NOTE THAT IF ALL SERVERS ARE NOT SUPPORTED ESPECIALLY THE FIRST ONE
        'THEN THIS PART WILL TAKE THE LONGEST TIME
        Dim currentTask = Await Task.WhenAny(tasks.ToArray()).ConfigureAwait(False)

        _log.AddText($"A task completed inside GetFirstValidServerFromWebServiceAsync.", True, "GetFirstValidServerFromWebServiceAsync")
        _log.AddText($"Remove completed task.", True, "GetFirstValidServerFromWebServiceAsync")
        tasks.Remove(currentTask)
        _log.AddText($"Tasks: {tasks.Count}", True, "GetFirstValidServerFromWebServiceAsync")
        ' TestWebServiceAsync catches its own errors, so a completed probe yields a result rather
        ' than an exception.
        validServer = currentTask.GetAwaiter.GetResult
        _log.AddText($"result: {validServer}", True, "GetFirstValidServerFromWebServiceAsync")

        If String.IsNullOrEmpty(validServer.Server) Then
          'No server set
          If tasks.Count = 0 Then
            _log.AddText($"No more tasks looking for a server.", True, "GetFirstValidServerFromWebServiceAsync")
            Exit While
          Else
            'Some tasks may still be busy looking for the server.
            'loop round and wait for one of them to return a valid server.
          End If
        Else
          ' The first valid result ends the wait. The other probes are cancelled and are not
          ' awaited again.
          If tasks.Count > 0 Then
            'At this point we have a valid result so cancel the other tasks.
            _log.AddText($"Cancelling remaining tasks ...", True, "GetFirstValidServerFromWebServiceAsync")
            tokenSource.Cancel()
          End If
          'the valid result is available.
          Exit While
        End If

      End While
    End Using

    _log.AddText($"Found server: {validServer}", True, "GetFirstValidServerFromWebServiceAsync")
    _log.AddLineBlank()
    Return validServer

  End Function
#End Region

#Region "TestWebServiceAsync"
''' <summary>
''' Asks the server for GetServerVersion under ServicesApiFolder. If that answers with a non-success
''' status or an empty body, it asks again under the legacy wsapi.asmx/ folder. An exception on the
''' first request skips the legacy attempt. The answering folder becomes the result's Path and,
''' through UpdateFenrirexServerStatusAsync, CurrentServerPath.
''' </summary>
Public Async Function TestWebServiceAsync(server As String, timeout As TimeSpan, token As CancellationToken) As Task(Of ServerTestResult)
    _log.AddHeader2("TestWebServiceAsync")
    _log.AddText($"Received Value                 server: {server}", True, "TestWebServiceAsync")

    ' Nothing or an empty name returns at once with an empty Server, without any network call.
    If String.IsNullOrEmpty(server) Then
      _log.AddText($"Return EmptyResult", True, "TestWebServiceAsync")
      _log.AddLineBlank()
      Return New ServerTestResult With {
        .Server = "",
        .Version = "",
        .TargetServer = server
      }
    End If

    Try
      ' The folder is kept in a variable because it is overwritten for the legacy attempt and
      ' returned as Path.
      Dim serverFolder As String = ConnectionConstants.ServicesApiFolder
      Dim wsUri As String =
        $"{GetServiceAddress(AuthenticationServerType.WebService, server, ConnectionConstants.Services)}{serverFolder}GetServerVersion"

      Dim util As HttpUtil = HttpUtil.Create(False, False, False, False, _log)
      Dim client As HttpClient = util.GetHttpClient(timeout, String.Empty, server)

      Dim payload As String = ""
      _log.AddText($"Initial attempt wsUri: {wsUri}", True, "TestWebServiceAsync")
      Using response As HttpResponseMessage = Await client.GetAsync(wsUri, token).ConfigureAwait(False)
        _log.AddText($"GetServerVersion got response (Status Code: {response.StatusCode})", True, "TestWebServiceAsync")
        If response.IsSuccessStatusCode Then
          payload = Await response.Content.ReadAsStringAsync.ConfigureAwait(False)
        Else
          _log.AddText($"Non success status code {response.StatusCode} was returned for server {server} and path {serverFolder}.", True, "TestWebServiceAsync")
        End If
      End Using

      'Legacy fallback service check
      If String.IsNullOrEmpty(payload) Then
        'Legacy wrapper folder
        serverFolder = "wsapi.asmx/"
        ' The same service address with the legacy folder, using the same client and token.
        wsUri =
          $"{GetServiceAddress(AuthenticationServerType.WebService, server, ConnectionConstants.Services)}{serverFolder}GetServerVersion"
        _log.AddText($"Attempt legacy wsUri: {wsUri}", True, "TestWebServiceAsync")
        Using legacyResponse As HttpResponseMessage = Await client.GetAsync(wsUri, token).ConfigureAwait(False)
          _log.AddText($"Legacy GetServerVerion got response (Status Code: {legacyResponse.StatusCode})", True, "TestWebServiceAsync")
          If legacyResponse.IsSuccessStatusCode Then
            payload = Await legacyResponse.Content.ReadAsStringAsync.ConfigureAwait(False)
          Else
            _log.AddText($"Non success status code {legacyResponse.StatusCode} was returned for legacy server {server} and path {serverFolder}.", True, "TestWebServiceAsync")
          End If
        End Using
      End If

      ' The version is extracted from the XML payload by Common.ConvertFromXmlChildNode. Server is
      ' returned exactly as passed in, so a :port suffix survives into CurrentFenrirexServer.
      If Not String.IsNullOrEmpty(payload) Then
        Dim returnValue As String = Common.ConvertFromXmlChildNode(payload)
        _log.AddText($"Returning valid server: {server}, version: {returnValue}", True, "TestWebServiceAsync")
        _log.AddLineBlank()
        Return New ServerTestResult With {
          .Server = server,
          .Version = returnValue,
          .Path = serverFolder,
          .TargetServer = server
        }
      End If

    Catch tcEx As TaskCanceledException
      ' TaskCanceledException derives from OperationCanceledException, so it is caught first to
      ' log timeouts and cancellations separately.
      _log.AddText($"Task Canceled for server: {server}.", True, "TestWebServiceAsync")
    Catch ocEx As OperationCanceledException
      _log.AddText($"Operation Canceled for server: {server}", True, "TestWebServiceAsync")
    Catch hrEx As HttpRequestException
      _log.AddText($"HttpRequestException for server: {server}. {Common.GetNestedExceptionMessage(hrEx)}", True, "TestWebServiceAsync")
    Catch cEx As COMException
      _log.AddText($"COM Error for server: {server}. {cEx.Message}", True, "TestWebServiceAsync")
    Catch ex As Exception
      _log.AddText($"Unexpected Error for server: {server} {ex}", True, "TestWebServiceAsync")
    End Try

    _log.AddText($"Return empty Server and version ", True, "TestWebServiceAsync")
    _log.AddLineBlank()
    ' An empty Server marks this server as unavailable for every caller, which all test Server
    ' with IsNullOrEmpty.
    Return New ServerTestResult With {
      .Server = "",
      .Version = "",
      .Path = "",
      .TargetServer = server
    }
  End Function
#End Region

End Class
