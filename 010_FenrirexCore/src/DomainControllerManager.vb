' Finds and caches reachable global catalog (GC) and domain controller (DC) servers for the
' computer's Active Directory forest, and hands out DirectoryEntry and DirectorySearcher objects
' bound to them. The constructor only records settings and whether the computer belongs to a
' domain. Load then picks a GC through UpdateCurrentGC and, if that works, fills the forest's DNS
' and NetBIOS domain lists, its DC list and its UPN suffixes under a lock that every instance
' shares. Later lookups reuse those lists, plus time-limited caches of the chosen GC and of one DC
' per domain, probing candidate servers in parallel and keeping the first that answers. A COM
' failure while loading triggers Reset, which clears the caches and runs Load again; a flag stops
' a second nested reset.
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Threading

Public Class DomainControllerManager
    ''' <summary>
    ''' Passed to GetLogfile with its {0} placeholder still in place; nothing here formats it.
    ''' </summary>
    Private Const LogfileName As String = "FenrirexDomainControllerManager-{0}.log"
    ''' <summary>
    ''' Shared, so one lock serialises directory work across every instance in the process. SyncLock
    ''' uses Monitor, which is re-entrant, so nested blocks on the same thread do not deadlock. One
    ''' example is Load holding the lock while GetGlobalCatalogSearcher takes it again.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object
    Private _log As Logfile
    Private _directoryId As String
    ''' <summary>
    ''' True only while Reset is running its Load call. A Reset requested from inside that Load
    ''' throws instead of recursing, so a persistent COM failure ends after a single reset.
    ''' </summary>
    Private _resetInProgress As Boolean
    ''' <summary>
    ''' Candidate GC host names. Discovered names are lower-cased, while names copied from DomainGCs
    ''' are kept as given. LoadTargetGlobalCatalogServerNames rebuilds the list when it expires or
    ''' is empty.
    ''' </summary>
    Private _targetGlobalCatalogNames As New List(Of String)
    Private _targetGlobalCatalogRefreshTime As TimeSpan = TimeSpan.FromHours(24)
    ''' <summary>
    ''' Starting at Date.MinValue makes Date.Now minus this value far larger than 24 hours, so the
    ''' first refresh check always rebuilds the candidate list.
    ''' </summary>
    Private _lastTargetGlobalCatalogRefresh As DateTime = Date.MinValue
    ''' <summary>
    ''' Host name of the chosen GC. When the GC was found by probing, this is the dnsHostName the
    ''' server itself reported; otherwise it is the local FQDN. String.Empty means no GC is chosen
    ''' and forces a new selection in UpdateCurrentGC.
    ''' </summary>
    Private _CurrentGCName As String
    Private _globalCatalogDirectoryEntry As DirectoryEntry
    ''' <summary>
    ''' Maps a DNS domain name to the DC chosen for it and the time of that choice. The value is a
    ''' structure, so changing an entry means replacing it in the dictionary.
    ''' </summary>
    Private _currentDomainControllers As New Dictionary(Of String, DomainControllerStruct)
    ''' <summary>
    ''' Time the current GC was selected, compared against DomainControllerRefreshTime;
    ''' Date.MinValue means no GC has been selected yet.
    ''' </summary>
    Private _lastUsedGC As DateTime = Date.MinValue
    ''' <summary>
    ''' Maps a lower-cased computer name to its DNS domain. GetDnsDomainNameFromComputerName fills
    ''' it, and only Reset empties it.
    ''' </summary>
    Private _computerDomainsCache As New Dictionary(Of String, String)
    ''' <summary>
    ''' Pairs of (domain DNS name taken from the result path, lower-cased DC dnsHostName). The field
    ''' is Nothing until LoadForestDomainControllerNames first succeeds.
    ''' </summary>
    Private _forestDomainControllerNames As List(Of Tuple(Of String, String))
    ''' <summary>
    ''' Parallel to _DomainNetBiosNames: index i of one list and index i of the other describe the
    ''' same domain. GetNetBiosDomainNameFromDns and GetDnsDomainNameFromNetBios depend on that
    ''' alignment.
    ''' </summary>
    Private _DomainDnsNames As New List(Of String)
    Private _DomainNetBiosNames As New List(Of String)
    Private _ForestUpnSuffixes As New List(Of String)
    ''' <summary>
    ''' Maximum age of both the GC choice and each cached DC choice before UpdateCurrentGC or
    ''' GetDCname selects again.
    ''' </summary>
    Private _DomainControllerRefreshTime As TimeSpan
    ''' <summary>
    ''' Client-side timeout copied onto searchers; a value of zero seconds or less leaves the
    ''' searcher's timeout unset.
    ''' </summary>
    Private _DomainAccessTimeout As TimeSpan
    ''' <summary>
    ''' Optional fixed GC list. When set, it replaces forest discovery in
    ''' LoadTargetGlobalCatalogServerNames.
    ''' </summary>
    Private _DomainGCs As String()
    ''' <summary>
    ''' Optional preferred DC host names that GetAllDCs matches against the discovered names.
    ''' </summary>
    Private _DomainDCs As String()
    Private _Online As Boolean
    Private _DomainMember As Boolean
    Private _RootDomainName As String
    Private _PrimaryDomainName As String
    Private _ComputerDomainName As String
    Private _RootDomainNamingContext As String

#Region " Properties "
    Public ReadOnly Property CurrentGCName As String
        Get
            Return _CurrentGCName
        End Get
    End Property

    Public Property DomainControllerRefreshTime As TimeSpan
        Get
            Return _DomainControllerRefreshTime
        End Get
        Set
            _DomainControllerRefreshTime = Value
        End Set
    End Property

    Public Property DomainAccessTimeout As TimeSpan
        Get
            Return _DomainAccessTimeout
        End Get
        Set
            _DomainAccessTimeout = Value
        End Set
    End Property

    ''' <summary>
    ''' Reassigning this only takes effect when the candidate GC list next reloads, which happens
    ''' after it expires or empties.
    ''' </summary>
    Public Property DomainGCs As String()
        Get
            Return _DomainGCs
        End Get
        Set
            _DomainGCs = Value
        End Set
    End Property

    ''' <summary>
    ''' Entries are lower-cased and compared for exact equality with discovered DC host names, so
    ''' they must be full host names to be treated as preferred.
    ''' </summary>
    Public Property DomainDCs As String()
        Get
            Return _DomainDCs
        End Get
        Set
            _DomainDCs = Value
        End Set
    End Property

    ''' <summary>
    ''' Set to True only by UpdateCurrentGC after it selects a reachable GC. Reset, workgroup
    ''' machines and failed selections leave it False.
    ''' </summary>
    Public ReadOnly Property Online As Boolean
        Get
            Return _Online
        End Get
    End Property

    Public ReadOnly Property DomainMember As Boolean
        Get
            Return _DomainMember
        End Get
    End Property

    Public ReadOnly Property RootDomainName As String
        Get
            Return _RootDomainName
        End Get
    End Property

    ''' <summary>
    ''' Comes either from SetPrimaryDomainName or, while still empty, from the path of the service
    ''' connection point that UpdateCurrentGC searches for.
    ''' </summary>
    Public ReadOnly Property PrimaryDomainName As String
        Get
            Return _PrimaryDomainName
        End Get
    End Property

    Public ReadOnly Property ComputerDomainName As String
        Get
            Return _ComputerDomainName
        End Get
    End Property

    ''' <summary>
    ''' Read once from the chosen GC's RootDSE and then reused across GC changes and resets. The
    ''' configuration-partition paths are built from it.
    ''' </summary>
    Public ReadOnly Property RootDomainNamingContext As String
        Get
            Return _RootDomainNamingContext
        End Get
    End Property

    ''' <summary>
    ''' The lists are returned directly rather than copied. Loading assigns new list objects to the
    ''' DNS names and UPN suffixes, but clears and refills the NetBIOS list in place. A caller
    ''' holding an old DNS or UPN reference therefore sees stale data, while a held NetBIOS
    ''' reference changes underneath it.
    ''' </summary>
    Public ReadOnly Property DomainDnsNames As List(Of String)
        Get
            Return _DomainDnsNames
        End Get
    End Property

    Public ReadOnly Property DomainNetBiosNames As List(Of String)
        Get
            Return _DomainNetBiosNames
        End Get
    End Property

    Public ReadOnly Property ForestUpnSuffixes As List(Of String)
        Get
            Return _ForestUpnSuffixes
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Only reads settings and the computer's domain name. No server is contacted and Online stays
    ''' False until Load runs.
    ''' </summary>
    Public Sub New(settings As ProcessSettings)
        InitialiseLog()
        _log.AddHeader1("New DomainControllerManager")

        DomainControllerRefreshTime = settings.DomainControllerRefreshTime
        DomainAccessTimeout = settings.DomainAccessTimeout
        DomainGCs = settings.DomainGCs
        DomainDCs = settings.DomainDCs
        _ComputerDomainName = ActiveDirectoryTools.GetComputerDnsDomainName()
        _log.AddText($"Computer Domain Name: {ComputerDomainName}", True, ".ctor")

        ' An empty computer domain name marks a workgroup machine, and on such a machine every
        ' WorkgroupException guard throws.
        _DomainMember = Not String.IsNullOrEmpty(_ComputerDomainName)
        _log.AddText($"Domain Member: {DomainMember}", True, ".ctor")

        _log.AddText("New DomainControllerManager Complete", True, ".ctor")
        _log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Selects a GC (retrying without the local machine if needed) and then, only when Online,
    ''' fills the three forest lists while holding the shared lock. Errors from GC selection are
    ''' logged and swallowed, leaving Online False. Errors from the list loaders propagate to the
    ''' caller. A loader that calls Reset runs this method again from the start.
    ''' </summary>
    Public Sub Load()
        _log.AddHeader1(NameOf(Load))

        If Me.DomainMember Then
            Try
                _log.AddText("Calling UpdateCurrentGC", True, NameOf(Load))
                UpdateCurrentGC()
            Catch ex As Exception
                _log.AddText($"Error: {ex}", True, NameOf(Load))
            End Try

            ' The retry applies only when the first selection ended offline yet still left a GC
            ' name behind.
            If Not Online AndAlso Not String.IsNullOrEmpty(CurrentGCName) Then
                Dim computerFQDN As String = ActiveDirectoryTools.GetComputerFQDN()
                _log.AddText($"computerFQDN: {computerFQDN}", True, NameOf(Load))
                _log.AddText($"CurrentGCName: {CurrentGCName}", True, NameOf(Load))

                If CurrentGCName = computerFQDN Then
                    ' Connectivity failed with the current GC, possible that it is the local machine, so skip it
                    _log.AddText($"Local machine is the current GC.", True, NameOf(Load))

                    Try
                        _log.AddText("Calling UpdateCurrentGC avoiding use of local GC", True, NameOf(Load))
                        UpdateCurrentGC(True)
                    Catch ex As Exception
                        _log.AddText($"Error: {ex}", True, NameOf(Load))
                    End Try
                Else
                    _log.AddText($"Local machine is NOT the current GC.", True, NameOf(Load))
                End If
            End If

            _log.AddText($"Using GC: {CurrentGCName}", True, NameOf(Load))
            _log.AddText($"Online: {Online}", True, NameOf(Load))

            ' Each loader may hit a COM error and call Reset, which re-enters Load on this thread
            ' while the lock is already held.
            If Online Then
                SyncLock _lock
                    _log.AddText("SyncLock On", True, NameOf(Load))

                    _log.AddText("Calling LoadForestDomainNames", True, NameOf(Load))
                    LoadForestDomainNames()

                    _log.AddText("Calling LoadForestDomainControllerNames", True, NameOf(Load))
                    LoadForestDomainControllerNames()

                    _log.AddText("Calling LoadForestUpnSuffixes", True, NameOf(Load))
                    LoadForestUpnSuffixes()
                End SyncLock
                _log.AddText("SyncLock Off", True, NameOf(Load))
            End If
        Else
            ' Not a Domain member so no Domain controllers exist
            _Online = False
        End If

        _log.AddText("Load Complete", True, NameOf(Load))
        _log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' UpdateCurrentGC searches for a primary domain only while this value is empty, so setting it
    ''' beforehand skips that search.
    ''' </summary>
    Public Sub SetPrimaryDomainName(domainName As String)
        _PrimaryDomainName = domainName
    End Sub

    ''' <summary>
    ''' Clears the GC and DC caches, disposing their DirectoryEntry objects, and then reloads.
    ''' DomainDnsNames, DomainNetBiosNames, ForestUpnSuffixes, RootDomainNamingContext,
    ''' RootDomainName and PrimaryDomainName are not cleared here. They keep their old values until
    ''' Load replaces them.
    ''' </summary>
    Public Sub Reset()
        _log.AddHeader2(NameOf(Reset))
        ' Reached only when a loader inside the Load call below hits a COM error and requests
        ' another reset.
        If _resetInProgress Then Throw New ActiveDirectoryOperationException("Active Directory could not be reached after a reset.")
        ' Emptying the candidate list makes the next LoadTargetGlobalCatalogServerNames rebuild it
        ' even within its 24-hour lifetime. Zeroing _lastUsedGC forces UpdateCurrentGC to choose a
        ' GC again.
        _targetGlobalCatalogNames.Clear()
        _CurrentGCName = String.Empty
        _lastUsedGC = Date.MinValue
        ' The field keeps the disposed object until UpdateCurrentGC sees the expired time,
        ' disposes it again and sets it to Nothing, so a fresh binding is then created.
        _globalCatalogDirectoryEntry?.Dispose()
        _log.AddText("Global Gatalog items cleared", True, NameOf(Reset))
        For Each entry In _currentDomainControllers
            entry.Value.directoryEntry?.Dispose()
        Next
        _currentDomainControllers?.Clear()
        _computerDomainsCache?.Clear()
        _forestDomainControllerNames?.Clear()
        _log.AddText("Domain Controller items cleared", True, NameOf(Reset))
        _Online = False
        _log.AddText("Online = False", True, NameOf(Reset))
        _log.AddText("Calling Load()", True, NameOf(Reset))
        ' The flag is raised only around Load and lowered in Finally, so a failed reload still
        ' allows a later Reset.
        _resetInProgress = True
        Try
            Load()
        Finally
            _resetInProgress = False
        End Try
        _log.AddText("Domain Controller Manager Reset Complete", True, NameOf(Reset))
        _log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Refreshes the candidate GC list when it is older than _targetGlobalCatalogRefreshTime or
    ''' empty. Without DomainGCs it asks the current forest for its discoverable GCs and lower-cases
    ''' their names. With DomainGCs it copies the configured names as given. Discovery errors are
    ''' logged and swallowed, leaving the new list empty.
    ''' </summary>
    Private Sub LoadTargetGlobalCatalogServerNames()
        _log.AddHeader2(NameOf(LoadTargetGlobalCatalogServerNames))
        _log.AddText($"_lastTargetGlobalCatalogRefresh: {_lastTargetGlobalCatalogRefresh.ToLongDateString} {_lastTargetGlobalCatalogRefresh.ToLongTimeString}", True, NameOf(LoadTargetGlobalCatalogServerNames))

        Dim listExpired As Boolean
        If Date.Now - Me._lastTargetGlobalCatalogRefresh >= Me._targetGlobalCatalogRefreshTime Then
            _log.AddText("TargetGlobalCatalogNames list has expired. listExpired = True.", True, NameOf(LoadTargetGlobalCatalogServerNames))
            listExpired = True
        End If

        _log.AddText($"_targetGlobalCatalogNames.Count: {_targetGlobalCatalogNames.Count}", True, NameOf(LoadTargetGlobalCatalogServerNames))

        ' Example: with the default 24-hour lifetime, a list filled 25 hours ago gives listExpired
        ' True, so it is cleared and rebuilt. A non-empty list filled one hour ago is left
        ' untouched.
        If (listExpired OrElse _targetGlobalCatalogNames.Count = 0) Then
            Dim globalCatalogs As GlobalCatalogCollection
            Dim tmpGcNames As New List(Of String)

            _log.AddText($"DomainGCs is nothing: {(_DomainGCs Is Nothing)}", True, NameOf(LoadTargetGlobalCatalogServerNames))
            If (_DomainGCs Is Nothing) Then
                SyncLock _lock
                    _log.AddText("SyncLock On", True, NameOf(LoadTargetGlobalCatalogServerNames))
                    Try
                        _log.AddText("Calling FindAllDiscoverableGlobalCatalogs()", True, NameOf(LoadTargetGlobalCatalogServerNames))
                        globalCatalogs = Forest.GetCurrentForest.FindAllDiscoverableGlobalCatalogs
                        _log.AddText($"GC's found: {globalCatalogs.Count}", True, NameOf(LoadTargetGlobalCatalogServerNames))
                        For Each gc As GlobalCatalog In globalCatalogs
                            tmpGcNames.Add(gc.Name.ToLower)
                        Next
                    Catch ex As Exception
                        _log.AddText($"Error in FindAllDiscoverableGlobalCatalogs: {ex}", True, NameOf(LoadTargetGlobalCatalogServerNames))
                        ' Never mind
                    End Try
                End SyncLock
                _log.AddText("SyncLock Off", True, NameOf(LoadTargetGlobalCatalogServerNames))
            Else
                _log.AddText($"Adding {_DomainGCs.Count} GC's to the target list.", True, NameOf(LoadTargetGlobalCatalogServerNames))
                tmpGcNames.AddRange(_DomainGCs)
            End If

            ' The timestamp is renewed even when discovery failed and the list ended up empty. The
            ' Count = 0 test above still forces another attempt on the next call.
            If listExpired Then
                _log.AddText("Clearing the expired contents from _targetGlobalCatalogNames.", True, NameOf(LoadTargetGlobalCatalogServerNames))
                _targetGlobalCatalogNames.Clear()
            End If

            _targetGlobalCatalogNames.AddRange(tmpGcNames)
            _lastTargetGlobalCatalogRefresh = Date.Now
        End If

        _log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Decides which GC to use. The cached GC is dropped when it is older than
    ''' DomainControllerRefreshTime, or when avoidLocalGC is set and the current GC is this
    ''' computer. Selection prefers this computer if it is a candidate; otherwise all candidates are
    ''' probed in parallel and the first to answer is kept. When Online, the method also fills the
    ''' root naming values, the cached GC entry and, if still empty, PrimaryDomainName. Directory
    ''' errors from those reads propagate to the caller.
    ''' </summary>
    Private Sub UpdateCurrentGC(Optional avoidLocalGC As Boolean = False)
        _log.AddHeader2(NameOf(UpdateCurrentGC))
        _log.AddText($"avoidLocalGC: {avoidLocalGC}", True, NameOf(UpdateCurrentGC))

        Dim gcs As New List(Of String)
        Dim computerFQDN As String = ActiveDirectoryTools.GetComputerFQDN()
        _log.AddText($"computerFQDN: {computerFQDN}", True, NameOf(UpdateCurrentGC))

        If Not DomainMember Then WorkgroupException()

        _log.AddText($"{If(String.IsNullOrEmpty(CurrentGCName), "Last Used GC: None", $"Last Used GC: {CurrentGCName} refreshed at {_lastUsedGC.ToShortDateString} {_lastUsedGC.ToLongTimeString}")}", True, NameOf(UpdateCurrentGC))

        ' Example: with a one-hour refresh time, a GC chosen 61 minutes ago is dropped here, while
        ' one chosen 10 minutes ago is kept and probing is skipped. After Reset, _lastUsedGC is
        ' Date.MinValue, so this branch always runs.
        If _
            (Date.Now - _lastUsedGC >= DomainControllerRefreshTime) _
            OrElse _
            (avoidLocalGC AndAlso CurrentGCName = computerFQDN) _
        Then
            If Not _globalCatalogDirectoryEntry Is Nothing Then
                _log.AddText($"Removing Global Catalog DirectoryEntry from the cache.", True, NameOf(UpdateCurrentGC))
                _globalCatalogDirectoryEntry.Dispose()
                _globalCatalogDirectoryEntry = Nothing
            End If

            If Not String.IsNullOrEmpty(CurrentGCName) Then
                _log.AddText($"Removing Global Catalog name {CurrentGCName} from the cache.", True, NameOf(UpdateCurrentGC))
                _CurrentGCName = String.Empty
            End If
        End If

        _log.AddText($"GlobalCatalogDirectoryEntry is Nothing: {_globalCatalogDirectoryEntry Is Nothing}", True, NameOf(UpdateCurrentGC))
        _log.AddText($"CurrentGCName: {CurrentGCName}", True, NameOf(UpdateCurrentGC))
        _log.AddText($"Loading list of possible Global Catalog Servers", True, NameOf(UpdateCurrentGC))
        ' The candidate list is refreshed even when the cached GC is kept, because the list has
        ' its own separate lifetime.
        LoadTargetGlobalCatalogServerNames()
        _log.AddText($"Targeting Global Catalog count: {_targetGlobalCatalogNames.Count}", True, NameOf(UpdateCurrentGC))
        gcs.AddRange(_targetGlobalCatalogNames)

        ' Only this local working copy loses the computer's name; _targetGlobalCatalogNames still
        ' holds it, so later calls without avoidLocalGC can pick it again.
        If avoidLocalGC AndAlso gcs.Contains(computerFQDN) Then
            _log.AddText("Avoiding local GC.", True, NameOf(UpdateCurrentGC))
            gcs.Remove(computerFQDN)
        End If

        ' Only an empty name leads to selection. A name kept from the cache skips probing and
        ' leaves Online unchanged.
        If String.IsNullOrEmpty(CurrentGCName) Then
            _log.AddText($"Test Global Catalog count: {gcs.Count}", True, NameOf(UpdateCurrentGC))

            If gcs.Count = 0 Then
                _log.AddText("No Global Catalog servers were found or specified.", True, NameOf(UpdateCurrentGC))
                EventLog.WriteEntry(EventLogs.FenrirexCore, "No Global Catalog servers were found or specified.", EventLogEntryType.Warning, 2541)
                _CurrentGCName = String.Empty
                _Online = False
                _log.AddText($"Online: False. No Global Catalog servers were found.", True, NameOf(UpdateCurrentGC))
            Else
                If gcs.Contains(computerFQDN) Then
                    ' no need to test if the local GC is accessible
                    _log.AddText("Using local computer as a Global Catalog.", True, NameOf(UpdateCurrentGC))
                    _CurrentGCName = computerFQDN
                Else
                    _log.AddText("Calling GetFirstValidGlobalCatalogAsync", True, NameOf(UpdateCurrentGC))
                    Dim findBest As Task(Of String) = GetFirstValidGlobalCatalogAsync(gcs)
                    ' Blocking on the task works here because the async chain uses
                    ' ConfigureAwait(False), so its continuations never need this thread. The
                    ' result is Nothing when no candidate answered.
                    _CurrentGCName = findBest.GetAwaiter.GetResult
                End If

                If String.IsNullOrEmpty(CurrentGCName) Then
                    _log.AddText("No Global Catalog server could be contacted.", True, NameOf(UpdateCurrentGC))
                    EventLog.WriteEntry(EventLogs.FenrirexCore, "No Global Catalog server could be contacted.", EventLogEntryType.Warning, 2542)
                    _Online = False
                    _log.AddText("Online: False", True, NameOf(UpdateCurrentGC))
                    _log.AddText("No Global Catalog server could be contacted.", True, NameOf(UpdateCurrentGC))
                Else
                    _log.AddText($"Best GC found to be: {CurrentGCName}", True, NameOf(UpdateCurrentGC))
                    ' The refresh clock is set only when a GC was actually found, so a failed
                    ' attempt leaves the old time in place.
                    _lastUsedGC = Date.Now
                    EventLog.WriteEntry(EventLogs.FenrirexCore, $"Using Global Catalog server {CurrentGCName} since {_lastUsedGC.ToShortDateString} {_lastUsedGC.ToLongTimeString}", EventLogEntryType.Information, 1544)
                    _Online = True
                    _log.AddText("Online: True", True, NameOf(UpdateCurrentGC))
                    _log.AddText($"Using Global Catalog server {CurrentGCName} since {_lastUsedGC.ToShortDateString} {_lastUsedGC.ToLongTimeString}", True, NameOf(UpdateCurrentGC))
                End If
            End If
        Else
            ' still bound to the GC
            _log.AddText($"Using existing Global Catalog from the cache: {CurrentGCName}", True, NameOf(UpdateCurrentGC))
        End If

        If Online Then
            _log.AddText($"RootDomainNamingContext: {RootDomainNamingContext}", True, NameOf(UpdateCurrentGC))
            _log.AddText($"RootDomainName: {RootDomainName}", True, NameOf(UpdateCurrentGC))

            ' Both root values are read once from the chosen GC's RootDSE and are not cleared by
            ' Reset, so later GC changes reuse them.
            If String.IsNullOrEmpty(RootDomainNamingContext) OrElse String.IsNullOrEmpty(RootDomainName) Then
                _log.AddText($"Updating RootDomainNamingContext and RootDomainName to GC://{CurrentGCName}/rootDSE", True, NameOf(UpdateCurrentGC))

                Using rootDSE As New DirectoryEntry($"GC://{CurrentGCName}/rootDSE", Nothing, Nothing, AuthenticationTypes.ServerBind)
                    _RootDomainNamingContext = rootDSE.Properties("rootDomainNamingContext").Value.ToString
                    _log.AddText($"RootDomainNamingContext: {RootDomainNamingContext}", True, NameOf(UpdateCurrentGC))
                    _RootDomainName = ActiveDirectoryTools.GetDNSdomainFromLDAPpath(RootDomainNamingContext)
                    _log.AddText($"RootDomainName: {RootDomainName}", True, NameOf(UpdateCurrentGC))
                End Using
            End If

            ' The binding is created lazily and reused by every GC searcher until the GC choice
            ' expires. ServerBind with Nothing credentials binds to that named server using the
            ' process's own identity.
            If _globalCatalogDirectoryEntry Is Nothing Then
                _log.AddText("Creating new DirectoryEntry", True, NameOf(UpdateCurrentGC))
                _globalCatalogDirectoryEntry = New DirectoryEntry($"GC://{CurrentGCName}", Nothing, Nothing, AuthenticationTypes.ServerBind)
            End If

            _log.AddText($"PrimaryDomainName: {PrimaryDomainName}", True, NameOf(UpdateCurrentGC))

            ' PrimaryDomainName becomes the DNS domain of the first object the GC returns for this
            ' service connection point filter. If there is no match it stays empty, and the search
            ' repeats on each later call while Online.
            If String.IsNullOrEmpty(PrimaryDomainName) Then
                Using rootSearcher As New DirectorySearcher(_globalCatalogDirectoryEntry)
                    If DomainAccessTimeout.TotalSeconds > 0 Then
                        rootSearcher.ClientTimeout = DomainAccessTimeout
                        _log.AddText($"ClientTimeout: {DomainAccessTimeout.TotalSeconds} seconds", True, NameOf(UpdateCurrentGC))
                    Else
                        _log.AddText("ClientTimeout: Disabled", True, NameOf(UpdateCurrentGC))
                    End If

                    rootSearcher.Filter = $"(&(objectClass=serviceConnectionPoint)(keywords={"786549e0-3c93-45c7-9496-ea2e5c0616a3"}))"
                    _log.AddText($"Searcher Filter: {rootSearcher.Filter}", True, NameOf(UpdateCurrentGC))

                    _log.AddText("Searching for serviceConnectionPoint", True, NameOf(UpdateCurrentGC))
                    Dim sr As System.DirectoryServices.SearchResult = rootSearcher.FindOne
                    _log.AddText("Search complete", True, NameOf(UpdateCurrentGC))
                    If sr IsNot Nothing Then
                        _log.AddText($"Found Global Settings in Forest: {sr.Path}", True, NameOf(UpdateCurrentGC))
                        _PrimaryDomainName = ActiveDirectoryTools.GetDNSdomainFromLDAPpath(sr.Path)
                    End If
                    _log.AddText($"PrimaryDomainName: {PrimaryDomainName}", True, NameOf(UpdateCurrentGC))
                End Using
            End If
        End If

        _log.AddText($"Updated CurrentGCName: {CurrentGCName}", True, NameOf(UpdateCurrentGC))
        _log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Lists the DC host names for one domain, or for the whole forest when no domain is given,
    ''' narrowed to DomainDCs matches when usePreferred is set and at least one match exists. The
    ''' method reads _forestDomainControllerNames, so Load must have succeeded first.
    ''' </summary>
    Public Function GetAllDCs(usePreferred As Boolean, Optional domain As String = "") As List(Of String)
        _log.AddHeader1(NameOf(GetAllDCs))
        _log.AddText($"Received Values          usePreferred: {usePreferred}", True, NameOf(GetAllDCs))
        _log.AddText($"                               domain: {domain}", True, NameOf(GetAllDCs))

        If Not DomainMember Then
            WorkgroupException()
        End If

        Dim targetDomainDnsName As String = String.Empty
        If Not String.IsNullOrEmpty(domain) Then
            ' A dotted name is lower-cased to match the stored names. A NetBIOS name is converted,
            ' and an unknown one becomes empty, which the loop below treats the same as no domain.
            targetDomainDnsName = If(domain.Contains("."), domain.ToLower, GetDnsDomainNameFromNetBios(domain))
        End If
        _log.AddText($"Using DNS Domain Name: {If(String.IsNullOrEmpty(targetDomainDnsName), "Not Specified", targetDomainDnsName)}", True, NameOf(GetAllDCs))
        Dim preferredDCs As New List(Of String)
        Dim allDCs As New List(Of String)

        For Each dcGroup In _forestDomainControllerNames
            If String.IsNullOrEmpty(targetDomainDnsName) OrElse dcGroup.Item1 = targetDomainDnsName Then
                allDCs.Add(dcGroup.Item2)
                _log.AddText($"Added all DC: {dcGroup.Item2}", True, NameOf(GetAllDCs))
                ' DomainDCs entries are lower-cased before comparing because the discovered DC
                ' names were lower-cased when loaded.
                If usePreferred AndAlso DomainDCs IsNot Nothing Then
                    For Each preferred As String In DomainDCs
                        If dcGroup.Item2 = preferred.ToLower Then
                            preferredDCs.Add(dcGroup.Item2)
                            _log.AddText($"Added preferred DC: {dcGroup.Item2}", True, NameOf(GetAllDCs))
                        End If
                    Next
                End If
            End If
        Next

        ' Example: forest pairs (a.com, dc1.a.com), (a.com, dc2.a.com), (b.a.com, dc3.b.a.com),
        ' domain 'A.COM' and DomainDCs {'DC2.A.COM'} give allDCs of dc1 and dc2 and a preferred
        ' list of dc2 only, so dc2.a.com is returned. If no preferred name matches, both a.com DCs
        ' are returned. If no pair matches the domain, the list is empty.
        If preferredDCs.Count = 0 AndAlso allDCs.Count > 0 Then
            preferredDCs = allDCs
            _log.AddText("Added all DCs", True, NameOf(GetAllDCs))
        End If

        _log.AddText($"Returning {preferredDCs.Count} DCs", True, NameOf(GetAllDCs))
        _log.AddLineBlank()
        Return preferredDCs
    End Function

    ''' <summary>
    ''' Builds a new list each call by appending the NetBIOS names after the DNS names, so each
    ''' loaded domain appears once in each form.
    ''' </summary>
    Public Function GetAllDomainNamesInForest() As List(Of String)
        _log.AddHeader1(NameOf(GetAllDomainNamesInForest))

        Dim allDomainNames As New List(Of String)
        allDomainNames.AddRange(DomainDnsNames)
        allDomainNames.AddRange(DomainNetBiosNames)

        _log.AddLineBlank()

        Return allDomainNames
    End Function

    ''' <summary>
    ''' Case-insensitive test against both name forms: for a loaded domain, both 'CORP' and
    ''' 'corp.example.com' return True.
    ''' </summary>
    Public Function IsAdDomain(domainName As String) As Boolean
        _log.AddHeader1(NameOf(IsAdDomain))

        _log.AddText($"Received Values            domainName: {domainName}", True, NameOf(IsAdDomain))
        If GetAllDomainNamesInForest.Contains(domainName, StringComparer.OrdinalIgnoreCase) Then
            _log.AddText($"Domain name {domainName} found: Returning True", True, NameOf(IsAdDomain))
            Return True
        Else
            _log.AddText($"Domain name {domainName} NOT found: Returning False", True, NameOf(IsAdDomain))
            Return False
        End If
    End Function

    ''' <summary>
    ''' Checks only the forest's extra UPN suffixes. Domain names themselves are not accepted here,
    ''' unlike in IsDomainBasedUpn.
    ''' </summary>
    Public Function IsUpnSuffix(domainName As String) As Boolean
        _log.AddHeader1(NameOf(IsUpnSuffix))

        _log.AddText($"Received Values            domainName: {domainName}", True, NameOf(IsUpnSuffix))
        If ForestUpnSuffixes.Contains(domainName, StringComparer.OrdinalIgnoreCase) Then
            _log.AddText($"UPN suffix {domainName} found: Returning True", True, NameOf(IsUpnSuffix))
            Return True
        Else
            _log.AddText($"UPN suffix {domainName} NOT found: Returning False", True, NameOf(IsUpnSuffix))
            Return False
        End If
    End Function

    Public Function IsDomainBasedUpn(upn As String) As Boolean
        _log.AddHeader1(NameOf(IsDomainBasedUpn))

        _log.AddText($"Received Values                   upn: {upn}", True, NameOf(IsDomainBasedUpn))
        If String.IsNullOrEmpty(upn) OrElse Not upn.Contains("@") Then
            _log.AddText($"Invalid or blank UPN: Returning False", True, NameOf(IsDomainBasedUpn))
            Return False
        Else
            Dim upnSuffix As String = upn.Split("@"c)(1)
            If ForestUpnSuffixes.Contains(upnSuffix, StringComparer.OrdinalIgnoreCase) Then
                _log.AddText($"UPN suffix {upnSuffix} matches a forest UPN suffix: Returning True", True, NameOf(IsDomainBasedUpn))
                Return True
            ElseIf GetAllDomainNamesInForest.Contains(upnSuffix, StringComparer.OrdinalIgnoreCase) Then
                _log.AddText($"UPN suffix {upnSuffix} matches a domain name: Returning True", True, NameOf(IsDomainBasedUpn))
                Return True
            Else
                _log.AddText($"UPN suffix {upnSuffix} does NOT match a domain name: Returning False", True, NameOf(IsDomainBasedUpn))
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Loads the forest UPN suffixes with a single retry. A COMException triggers Reset, which
    ''' reloads everything including this method, followed by a second attempt whose failure is
    ''' thrown as ActiveDirectoryOperationException. Any other error is written to the event log and
    ''' thrown at once. GetDomainControllerAgentDetails, LoadForestDomainControllerNames and
    ''' LoadForestDomainNames follow the same pattern.
    ''' </summary>
    Private Sub LoadForestUpnSuffixes()
        _log.AddHeader2(NameOf(LoadForestUpnSuffixes))

        If Not DomainMember Then
            WorkgroupException()
        End If

        Dim retry As Boolean
        Try
            ' This collection will only reside within the configuration Partition of the forest. 
            ' It is not necessary to perform this action against the root partition.
            _log.AddText($"Calling LoadForestUpnSuffixesUnhandled", True, NameOf(LoadForestUpnSuffixes))
            _ForestUpnSuffixes = GetForestUpnSuffixesUnhandled()
        Catch comEx As System.Runtime.InteropServices.COMException
            _log.AddText($"COMException Error: {comEx}", True, NameOf(LoadForestUpnSuffixes))
            retry = True
        Catch ex As Exception
            EventLog.WriteEntry(EventLogs.FenrirexAD, $"Unable to retrieve UPN suffixes from Active Directory: {ex.Message}", EventLogEntryType.Error, 3538)
            _log.AddText($"Unable to retrieve UPN suffixes from Active Directory: {ex}", True, NameOf(LoadForestUpnSuffixes))
            _log.AddText("Throwing ActiveDirectoryOperationException", True, NameOf(LoadForestUpnSuffixes))
            Throw New ActiveDirectoryOperationException($"Unable to retrieve UPN suffixes from Active Directory: {ex.Message}", ex)
        End Try

        _log.AddText($"retry: {retry}", True, NameOf(LoadForestUpnSuffixes))
        If retry Then
            _log.AddText($"Calling ResetCurrentServerNames", True, NameOf(LoadForestUpnSuffixes))
            ' Reset is called outside the Try. If a reset is already running, its
            ' ActiveDirectoryOperationException passes straight out instead of being wrapped by
            ' the catch below.
            Reset()
            _log.AddText($"Current server names have been reset", True, NameOf(LoadForestUpnSuffixes))
            ' will try agin and throw an unhandled error
            Try
                _log.AddText($"Calling LoadForestUpnSuffixesUnhandled attempt #2", True, NameOf(LoadForestUpnSuffixes))
                _ForestUpnSuffixes = GetForestUpnSuffixesUnhandled()
            Catch ex As Exception
                _log.AddText($"Error: {ex}", True, NameOf(LoadForestUpnSuffixes))
                Throw New ActiveDirectoryOperationException($"Unable to retrieve UPN suffixes from Active Directory after two attempts: {ex.Message}", ex)
            End Try
        End If

        _log.AddText(If(ForestUpnSuffixes Is Nothing, "ForestUpnSuffixes: Nothing", $"ForestUpnSuffixes count: {ForestUpnSuffixes.Count}"), True, NameOf(LoadForestUpnSuffixes))
        _log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Reads the multi-valued uPNSuffixes attribute of the Partitions container; an attribute with
    ''' no values gives an empty list. DirectoryEntry binds lazily, so an unreachable server
    ''' surfaces at this property read as the COMException that the caller turns into a reset and
    ''' retry.
    ''' </summary>
    Private Function GetForestUpnSuffixesUnhandled() As List(Of String)
        _log.AddHeader2(NameOf(GetForestUpnSuffixesUnhandled))

        Dim allUpnSuffixes As New List(Of String)
        Dim i As Integer = 1

        _log.AddText("Calling GetConfigurationPartitionDirectoryEntry", True, NameOf(GetForestUpnSuffixesUnhandled))
        Using configPartitionDirectoryEntry As DirectoryEntry = GetConfigurationPartitionDirectoryEntry()
            For Each upnSuffix As String In configPartitionDirectoryEntry.Properties("uPNSuffixes")
                _log.AddText($"Found UPN Suffix {i}: {upnSuffix}", True, NameOf(GetForestUpnSuffixesUnhandled))
                allUpnSuffixes.Add(upnSuffix)
                i = i + 1
            Next
        End Using

        _log.AddText($"Returning Forest UPN suffixes", True, NameOf(GetForestUpnSuffixesUnhandled))
        _log.AddLineBlank()

        Return allUpnSuffixes
    End Function

    ''' <summary>
    ''' Returns a map from DC FQDN to agent version text, built from matching service connection
    ''' points anywhere in the forest through the GC. When offline it returns an empty map. The
    ''' result goes back to the caller rather than into a field.
    ''' </summary>
    Public Function GetDomainControllerAgentDetails() As Dictionary(Of String, String)
        _log.AddHeader2("LoadDomainControllerAgentDetails")

        If Not DomainMember Then
            WorkgroupException()
        End If

        Dim retry As Boolean
        Dim agentDetails As New Dictionary(Of String, String)
        Try
            _log.AddText($"Calling GetDomainControllerAgentDetailsUnhandled", True, NameOf(GetDomainControllerAgentDetails))
            agentDetails = GetDomainControllerAgentDetailsUnhandled()
        Catch comEx As System.Runtime.InteropServices.COMException
            _log.AddText($"COMException Error: {comEx}", True, NameOf(GetDomainControllerAgentDetails))
            retry = True
        Catch ex As Exception
            EventLog.WriteEntry(EventLogs.FenrirexAD, $"Unable to retrieve Domain Controller Agent information from Active Directory: {ex.Message}", EventLogEntryType.Error, 3831)
            _log.AddText($"Unable to retrieve Domain Controller Agent information from Active Directory: {ex}", True, NameOf(GetDomainControllerAgentDetails))
            _log.AddText("Throwing ActiveDirectoryOperationException", True, NameOf(GetDomainControllerAgentDetails))
            Throw New ActiveDirectoryOperationException($"Unable to retrieve Domain Controller Agent information from Active Directory: {ex.Message}", ex)
        End Try

        _log.AddText($"retry: {retry}", True, NameOf(GetDomainControllerAgentDetails))
        If retry Then
            _log.AddText($"Calling Reset", True, NameOf(GetDomainControllerAgentDetails))
            Reset()
            _log.AddText($"Current server names have been reset", True, NameOf(GetDomainControllerAgentDetails))
            ' will try agin and throw an unhandled error
            Try
                _log.AddText($"Calling GetDomainControllerAgentDetailsUnhandled attempt #2", True, NameOf(GetDomainControllerAgentDetails))
                agentDetails = GetDomainControllerAgentDetailsUnhandled()
            Catch ex As Exception
                _log.AddText($"Error: {ex}", True, NameOf(GetDomainControllerAgentDetails))
                Throw New ActiveDirectoryOperationException($"Unable to retrieve Domain Controller Agent information from Active Directory after two attempts: {ex.Message}", ex)
            End Try
        End If

        _log.AddText($"Returning agentDetails", True, NameOf(GetDomainControllerAgentDetails))
        _log.AddLineBlank()
        Return agentDetails
    End Function

    ''' <summary>
    ''' Replaces _forestDomainControllerNames. When offline, the inner call returns an empty list
    ''' rather than Nothing, so after any successful run GetAllDCs has a list to walk.
    ''' </summary>
    Private Sub LoadForestDomainControllerNames()
        _log.AddHeader2(NameOf(LoadForestDomainControllerNames))

        If Not DomainMember Then
            WorkgroupException()
        End If

        Dim retry As Boolean
        Try
            _log.AddText($"Calling GetForestDomainControllerNamesUnhandled", True, NameOf(LoadForestDomainControllerNames))
            _forestDomainControllerNames = GetForestDomainControllerNamesUnhandled()
        Catch comEx As System.Runtime.InteropServices.COMException
            _log.AddText($"COMException Error: {comEx}", True, NameOf(LoadForestDomainControllerNames))
            retry = True
        Catch ex As Exception
            EventLog.WriteEntry(EventLogs.FenrirexAD, $"Unable to retrieve Forest Domain Controller information from Active Directory: {ex.Message}", EventLogEntryType.Error, 3805)
            _log.AddText($"Unable to retrieve Forest Domain Controller information from Active Directory: {ex}", True, NameOf(LoadForestDomainControllerNames))
            _log.AddText("Throwing ActiveDirectoryOperationException", True, NameOf(LoadForestDomainControllerNames))
            Throw New ActiveDirectoryOperationException($"Unable to retrieve Forest Domain Controller information from Active Directory: {ex.Message}", ex)
        End Try

        _log.AddText($"retry: {retry}", True, NameOf(LoadForestDomainControllerNames))
        If retry Then
            _log.AddText($"Calling Reset", True, NameOf(LoadForestDomainControllerNames))
            Reset()
            _log.AddText($"Current server names have been reset", True, NameOf(LoadForestDomainControllerNames))
            ' will try agin and throw an unhandled error
            Try
                _log.AddText($"Calling GetForestDomainControllerNamesUnhandled attempt #2", True, NameOf(LoadForestDomainControllerNames))
                _forestDomainControllerNames = GetForestDomainControllerNamesUnhandled()
            Catch ex As Exception
                _log.AddText($"Error: {ex}", True, NameOf(LoadForestDomainControllerNames))
                Throw New ActiveDirectoryOperationException($"Unable to retrieve Forest Domain Controller information from Active Directory after two attempts: {ex.Message}", ex)
            End Try
        End If

        _log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Fills DomainDnsNames from the GC, then rebuilds DomainNetBiosNames in the same order by
    ''' looking up each domain's crossRef object under the Partitions container.
    ''' </summary>
    Private Sub LoadForestDomainNames()
        _log.AddHeader2(NameOf(LoadForestDomainNames))

        If Not DomainMember Then
            WorkgroupException()
        End If

        Dim retry As Boolean
        Try
            _log.AddText($"Calling GetDnsDomainNamesUnhandled", True, NameOf(LoadForestDomainNames))
            _DomainDnsNames = GetDnsDomainNamesUnhandled()
        Catch comEx As System.Runtime.InteropServices.COMException
            _log.AddText($"COMException Error: {comEx}", True, NameOf(LoadForestDomainNames))
            retry = True
        Catch ex As Exception
            EventLog.WriteEntry(EventLogs.FenrirexAD, $"Unable to retrieve domain information from Active Directory: {ex.Message}", EventLogEntryType.Error, 3800)
            _log.AddText($"Unable to retrieve domain information from Active Directory: {ex}", True, NameOf(LoadForestDomainNames))
            _log.AddText("Throwing ActiveDirectoryOperationException", True, NameOf(LoadForestDomainNames))
            Throw New ActiveDirectoryOperationException($"Unable to retrieve domain information from Active Directory: {ex.Message}", ex)
        End Try

        _log.AddText($"retry: {retry}", True, NameOf(LoadForestDomainNames))
        If retry Then
            _log.AddText($"Calling Reset", True, NameOf(LoadForestDomainNames))
            Reset()
            _log.AddText($"Current server names have been reset", True, NameOf(LoadForestDomainNames))
            ' will try agin and throw an unhandled error
            Try
                _log.AddText($"Calling GetDnsDomainNamesUnhandled attempt #2", True, NameOf(LoadForestDomainNames))
                _DomainDnsNames = GetDnsDomainNamesUnhandled()
            Catch ex As Exception
                _log.AddText($"Error: {ex}", True, NameOf(LoadForestDomainNames))
                Throw New ActiveDirectoryOperationException($"Unable to retrieve domain information from Active Directory after two attempts: {ex.Message}", ex)
            End Try
        End If

        _log.AddText($"Calling GetRootPartitionSearcher", True, NameOf(LoadForestDomainNames))
        ' Listing SearchRoot in the Using disposes the Partitions entry that
        ' GetConfigurationPartitionSearcher created, along with the searcher.
        Using configPartitionSearcher As DirectorySearcher = GetConfigurationPartitionSearcher(), configPartitionSearchRoot As DirectoryEntry = configPartitionSearcher.SearchRoot
            configPartitionSearcher.SearchScope = SearchScope.Subtree
            configPartitionSearcher.PropertiesToLoad.Add("nETBIOSName")

            ' Cleared and refilled in place, so the list keeps exactly one entry per DNS name, in
            ' the same order.
            _DomainNetBiosNames.Clear()
            For Each relativeDnsDomainName In DomainDnsNames
                configPartitionSearcher.Filter = $"(&(objectcategory=Crossref)(dnsRoot={relativeDnsDomainName})(nETBIOSName=*))"
                _log.AddText($"Filter: {configPartitionSearcher.Filter}", True, NameOf(LoadForestDomainNames))

                Dim sr = configPartitionSearcher.FindOne
                If sr Is Nothing Then
                    _log.AddText($"Result is nothing", True, NameOf(LoadForestDomainNames))
                    ' A domain with no matching crossRef gets its DNS name as a placeholder,
                    ' keeping the two lists aligned. Example: DNS names [a.com, b.a.com] where
                    ' only a.com has NetBIOS name 'acorp' give NetBIOS names [ACORP, b.a.com].
                    _DomainNetBiosNames.Add(relativeDnsDomainName)
                Else
                    ' Upper-cased so that GetDnsDomainNameFromNetBios, which upper-cases its
                    ' input, can find it.
                    Dim netbios As String = sr.Properties("netbiosname")(0).ToString.ToUpper
                    _log.AddText($"netbiosname: {netbios}", True, NameOf(LoadForestDomainNames))
                    _DomainNetBiosNames.Add(netbios)
                End If
            Next
        End Using

        _log.AddText(If(DomainDnsNames Is Nothing, "DomainNamesDns: Nothing", $"DomainNamesDns count: {DomainDnsNames.Count}"), True, NameOf(LoadForestDomainNames))
        _log.AddText(If(DomainNetBiosNames Is Nothing, "DomainNamesNetBios: Nothing", $"DomainNamesNetBios count: {DomainNetBiosNames.Count}"), True, NameOf(LoadForestDomainNames))
        _log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Searches the whole GC for matching service connection points while holding the shared lock;
    ''' when offline it returns an empty dictionary without searching.
    ''' </summary>
    Private Function GetDomainControllerAgentDetailsUnhandled() As Dictionary(Of String, String)
        _log.AddHeader2(NameOf(GetDomainControllerAgentDetailsUnhandled))

        Dim deDomainControllerAgents As New Dictionary(Of String, String)

        _log.AddText($"Online: {Online}", True, NameOf(GetDomainControllerAgentDetailsUnhandled))
        If Online Then
            SyncLock _lock
                Using gcSearcher As DirectorySearcher = GetGlobalCatalogSearcher()
                    gcSearcher.PropertiesToLoad.Add("distinguishedName")
                    gcSearcher.PropertiesToLoad.Add("description")
                    gcSearcher.SearchScope = SearchScope.Subtree
                    gcSearcher.Filter = $"(&(objectClass=serviceConnectionPoint)(keywords={"0bc2c265-2506-4cd7-aac5-d22e821bab5f"}))"
                    _log.AddText($"Filter: {gcSearcher.Filter}", True, NameOf(GetDomainControllerAgentDetailsUnhandled))

                    If _DomainAccessTimeout.TotalSeconds > 0 Then
                        gcSearcher.ClientTimeout = _DomainAccessTimeout
                    End If

                    _log.AddText($"Searching for Domain Controller Agents in the Forest", True, NameOf(GetDomainControllerAgentDetailsUnhandled))
                    Using adDomainControllerAgentCollection As SearchResultCollection = gcSearcher.FindAll
                        _log.AddText($"SearchResults is nothing: {(adDomainControllerAgentCollection Is Nothing)}", True, NameOf(GetDomainControllerAgentDetailsUnhandled))
                        If adDomainControllerAgentCollection Is Nothing Then
                            _log.AddText($"DC Agents found: none", True, NameOf(GetDomainControllerAgentDetailsUnhandled))
                            EventLog.WriteEntry(EventLogs.FenrirexCore, "No Domain Controller Agents could be found in the forest.", EventLogEntryType.Error, 3494)
                        Else
                            _log.AddText($"Number of Domain Controller Agents found: {adDomainControllerAgentCollection.Count}", True, NameOf(GetDomainControllerAgentDetailsUnhandled))
                            For Each foundDomainControllerAgent As SearchResult In adDomainControllerAgentCollection
                                ' Removing the agent object's own RDN leaves its parent's
                                ' distinguished name. Forward slashes are escaped before
                                ' ActiveDirectoryTools converts that DN into a host name.
                                Dim domainControllerFQDN As String = ActiveDirectoryTools.GetFQDNFromDN(foundDomainControllerAgent.Properties("distinguishedName")(0).ToString.Replace("/", "\/").Replace("CN=FenrirexDCAgent,", ""))
                                Dim agentVersion As String = foundDomainControllerAgent.Properties("description")(0).ToString
                                ' Keeps the segment after the first '=', so 'Version=2.1' gives
                                ' '2.1'. Text without '=' is used whole.
                                If agentVersion.Contains("=") Then agentVersion = agentVersion.Split("="c)(1)

                                ' When a DC is reported twice, the later result's version wins,
                                ' and Add cannot throw on a duplicate key.
                                If deDomainControllerAgents.ContainsKey(domainControllerFQDN) Then
                                    _log.AddText($"Removing existing entry for agent on DC {domainControllerFQDN}", True, NameOf(GetDomainControllerAgentDetailsUnhandled))
                                    deDomainControllerAgents.Remove(domainControllerFQDN)
                                End If

                                deDomainControllerAgents.Add(domainControllerFQDN, agentVersion)
                                _log.AddText($"Found Domain Controller Agent version {agentVersion} on DC {domainControllerFQDN}", True, NameOf(GetDomainControllerAgentDetailsUnhandled))
                            Next
                        End If
                    End Using
                End Using
            End SyncLock
        End If
        
        _log.AddText($"Returning Domain Controller Agent Details", True, NameOf(GetDomainControllerAgentDetailsUnhandled))
        _log.AddLineBlank()
        Return deDomainControllerAgents
    End Function

    ''' <summary>
    ''' Lists the forest's DCs from the GC while holding the shared lock. When offline it returns an
    ''' empty list.
    ''' </summary>
    Private Function GetForestDomainControllerNamesUnhandled() As List(Of Tuple(Of String, String))
        _log.AddHeader2(NameOf(GetForestDomainControllerNamesUnhandled))

        Dim deForestDCnames As New List(Of Tuple(Of String, String))

        _log.AddText($"Online: {Online}", True, NameOf(GetForestDomainControllerNamesUnhandled))
        If Online Then
            SyncLock _lock
                Using gcSearcher As DirectorySearcher = GetGlobalCatalogSearcher()
                    gcSearcher.PropertiesToLoad.Add("dNSHostName")
                    gcSearcher.SearchScope = SearchScope.Subtree
                    ' The rule OID 1.2.840.113556.1.4.803 is LDAP's bitwise-AND match, so this
                    ' selects computer objects whose userAccountControl has the 8192 bit set. The
                    ' event text below calls these writable domain controllers.
                    gcSearcher.Filter = "(&(objectCategory=computer)(objectClass=computer)(userAccountControl:1.2.840.113556.1.4.803:=8192))"
                    _log.AddText($"Filter: {gcSearcher.Filter}", True, NameOf(GetForestDomainControllerNamesUnhandled))

                    If _DomainAccessTimeout.TotalSeconds > 0 Then
                        gcSearcher.ClientTimeout = _DomainAccessTimeout
                    End If

                    _log.AddText($"Searching for Domain Controllers in the Forest", True, NameOf(GetForestDomainControllerNamesUnhandled))
                    Using adDomainControllerCollection As SearchResultCollection = gcSearcher.FindAll
                        _log.AddText($"SearchResults is nothing: {(adDomainControllerCollection Is Nothing)}", True, NameOf(GetForestDomainControllerNamesUnhandled))
                        If adDomainControllerCollection Is Nothing Then
                            _log.AddText($"DC's found: none", True, NameOf(GetForestDomainControllerNamesUnhandled))
                            EventLog.WriteEntry(EventLogs.FenrirexCore, "No Writable Domain Controllers could be found in the forest.", EventLogEntryType.Error, 3499)
                        Else
                            _log.AddText($"Number of Domain Controllers found: {adDomainControllerCollection.Count}", True, NameOf(GetForestDomainControllerNamesUnhandled))
                            For Each foundDomainController As SearchResult In adDomainControllerCollection
                                ' The domain comes from the result's path, and the host name is
                                ' lower-cased to match how GetAllDCs and GetDCname compare names.
                                Dim dcDomain As String = ActiveDirectoryTools.GetDNSdomainFromLDAPpath(foundDomainController.Path)
                                Dim dcName As String = foundDomainController.Properties("dnsHostName")(0).ToString.ToLower
                                deForestDCnames.Add(System.Tuple.Create(dcDomain, dcName))
                                _log.AddText($"Found Domain Controller {dcName} in domain {dcDomain}", True, NameOf(GetForestDomainControllerNamesUnhandled))
                            Next
                        End If
                    End Using
                End Using
            End SyncLock
        End If

        _log.AddText($"Returning Domain Controller Names", True, NameOf(GetForestDomainControllerNamesUnhandled))
        _log.AddLineBlank()
        Return deForestDCnames
    End Function

    ''' <summary>
    ''' Every domainDNS object the GC returns becomes one entry, named from its path.
    ''' PropertyNamesOnly avoids fetching attribute values, since only the path is used. Unlike the
    ''' DC and agent readers, this method takes no lock itself, but Load calls it while holding
    ''' _lock.
    ''' </summary>
    Private Function GetDnsDomainNamesUnhandled() As List(Of String)
        _log.AddHeader2(NameOf(GetDnsDomainNamesUnhandled))

        Dim allDomainNames As New List(Of String)

        _log.AddText($"Online: {Online}", True, NameOf(GetDnsDomainNamesUnhandled))
        If Online Then
            Using gcSearcher As DirectorySearcher = GetGlobalCatalogSearcher()
                gcSearcher.PropertyNamesOnly = True
                gcSearcher.SearchScope = SearchScope.Subtree
                gcSearcher.Filter = $"(objectClass=domainDNS)"
                _log.AddText($"Filter: {gcSearcher.Filter}", True, NameOf(GetDnsDomainNamesUnhandled))

                _log.AddText($"Searching for Domains in the Forest", True, NameOf(GetDnsDomainNamesUnhandled))
                Using mySearchResultCollection As SearchResultCollection = gcSearcher.FindAll
                    Dim domainName As String

                    _log.AddText($"Number of Domains found: {mySearchResultCollection.Count}", True, NameOf(GetDnsDomainNamesUnhandled))
                    For Each mySearchResultEntry As SearchResult In mySearchResultCollection
                        domainName = ActiveDirectoryTools.GetDNSdomainFromLDAPpath(mySearchResultEntry.Path)
                        allDomainNames.Add(domainName)
                        _log.AddText($"Domain found: {domainName}", True, NameOf(GetDnsDomainNamesUnhandled))
                    Next
                End Using
            End Using
        End If

        _log.AddText($"Returning DNS domains", True, NameOf(GetDnsDomainNamesUnhandled))
        _log.AddLineBlank()

        Return allDomainNames
    End Function

    Public Function GetDCdirectoryEntry(Optional domain As String = "") As DirectoryEntry
        _log.AddHeader1(NameOf(GetDCdirectoryEntry))

        _log.AddText($"Received Values                domain: {domain}", True, NameOf(GetDCdirectoryEntry))
        If Not DomainMember Then
            WorkgroupException()
        End If

        If String.IsNullOrEmpty(domain) Then domain = ComputerDomainName
        _log.AddText($"Online: {Online}", True, NameOf(GetDCdirectoryEntry))
        If Online Then
            Dim targetDomainDnsName As String = If(domain.Contains("."), domain, GetDnsDomainNameFromNetBios(domain))

            _log.AddText($"Using DNS Domain Name: {targetDomainDnsName}", True, NameOf(GetDCdirectoryEntry))
            _log.AddText("Calling GetDCname()", True, NameOf(GetDCdirectoryEntry))
            If String.IsNullOrEmpty(targetDomainDnsName) OrElse String.IsNullOrEmpty(GetDCname(targetDomainDnsName)) Then
                _log.AddText("No DC was found", True, NameOf(GetDCdirectoryEntry))
                _log.AddText("Returning Nothing", True, NameOf(GetDCdirectoryEntry))
                _log.AddLineBlank()
                Return Nothing
            End If

            ' GetDCname has just added or confirmed this key, so the indexer finds it.
            Dim myDomainControllerStruct As DomainControllerStruct = _currentDomainControllers(targetDomainDnsName)
            If myDomainControllerStruct.directoryEntry Is Nothing Then
                ' populate it for this entry in the cache
                _log.AddText($"Creating Domain Controller directoryEntry for DC {myDomainControllerStruct.name} in cache for domain {targetDomainDnsName}", True, NameOf(GetDCdirectoryEntry))
                ' DomainControllerStruct is a value type, so editing the copy would leave the
                ' dictionary unchanged. A new struct is built and swapped in, keeping the original
                ' lastUsed so the expiry time is not extended.
                Dim myNewDomainControllerStruct As DomainControllerStruct = Nothing
                myNewDomainControllerStruct.lastUsed = myDomainControllerStruct.lastUsed
                myNewDomainControllerStruct.name = myDomainControllerStruct.name
                myNewDomainControllerStruct.directoryEntry = New DirectoryEntry($"LDAP://{myDomainControllerStruct.name}/{ActiveDirectoryTools.GetDistinguishedNameFromDNSdomain(targetDomainDnsName)}", Nothing, Nothing, AuthenticationTypes.ServerBind)

                _log.AddText($"Removing entry without directoryEntry", True, NameOf(GetDCdirectoryEntry))
                _currentDomainControllers.Remove(targetDomainDnsName)
                _log.AddText($"Adding entry with directoryEntry", True, NameOf(GetDCdirectoryEntry))
                _currentDomainControllers.Add(targetDomainDnsName, myNewDomainControllerStruct)
                myDomainControllerStruct = myNewDomainControllerStruct
            End If

            _log.AddText($"Returning DirectoryEntry with Path: {myDomainControllerStruct.directoryEntry.Path}", True, NameOf(GetDCdirectoryEntry))
            _log.AddLineBlank()
            Return myDomainControllerStruct.directoryEntry
        Else
            _log.AddText($"Returning Nothing", True, NameOf(GetDCdirectoryEntry))
            _log.AddLineBlank()
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the host name of one reachable DC for a domain, defaulting to the computer's own
    ''' domain. A cached choice is reused until it is DomainControllerRefreshTime old. Offline it
    ''' returns empty. Online with no reachable DC, it logs an event and throws
    ''' ActiveDirectoryObjectNotFoundException.
    ''' </summary>
    Public Function GetDCname(Optional domain As String = "") As String
        _log.AddHeader1(NameOf(GetDCname))

        _log.AddText($"Received Values                domain: {domain}", True, NameOf(GetDCname))
        If Not DomainMember Then
            WorkgroupException()
        End If

        If String.IsNullOrEmpty(domain) Then domain = ComputerDomainName
        Dim dcName As String = String.Empty

        If Online Then
            Dim targetDomainDnsName As String = If(domain.Contains("."), domain, GetDnsDomainNameFromNetBios(domain))
            _log.AddText($"Using DNS Domain Name: {targetDomainDnsName}", True, NameOf(GetDCname))

            SyncLock _lock
                _log.AddText("SyncLock On", True, NameOf(GetDCname))
                If _currentDomainControllers.ContainsKey(targetDomainDnsName) Then
                    Dim myDomainControllerStruct As DomainControllerStruct = _currentDomainControllers(targetDomainDnsName)

                    _log.AddText($"lastUsed: {myDomainControllerStruct.lastUsed.ToShortDateString} {myDomainControllerStruct.lastUsed.ToLongTimeString}", True, NameOf(GetDCname))
                    ' Example: with a 30-minute refresh time, an entry 31 minutes old is disposed
                    ' and removed and a fresh choice follows. An entry 5 minutes old is returned
                    ' without probing.
                    If Date.Now - myDomainControllerStruct.lastUsed >= Me.DomainControllerRefreshTime Then
                        _log.AddText($"Removing Domain Controller name {myDomainControllerStruct.name} from the cache due to cache refresh time.", True, NameOf(GetDCname))
                        ' Cache expired
                        myDomainControllerStruct.directoryEntry?.Dispose()
                        _currentDomainControllers.Remove(targetDomainDnsName)
                    Else
                        _log.AddText($"Found valid Domain Controller name {myDomainControllerStruct.name} in the cache.", True, NameOf(GetDCname))
                        dcName = myDomainControllerStruct.name
                    End If
                Else
                    _log.AddText($"A Domain Controller entry for domain {targetDomainDnsName} was not found in the cache.", True, NameOf(GetDCname))
                End If

                If String.IsNullOrEmpty(dcName) Then
                    ' Passing True narrows candidates to the DomainDCs entries for this domain
                    ' whenever any of them match.
                    Dim dcNames As List(Of String) = GetAllDCs(True, targetDomainDnsName)
                    _log.AddText($"Targeting DC count: {dcNames.Count}", True, NameOf(GetDCname))

                    If dcNames.Count = 0 Then
                        EventLog.WriteEntry(EventLogs.FenrirexCore, "No Domain Controllers could be found.", EventLogEntryType.Error, 3498)
                        dcName = String.Empty
                    Else
                        Dim computerFQDN As String = ActiveDirectoryTools.GetComputerFQDN()

                        ' The shortcut applies only when this computer is one of the candidates
                        ' and its own domain is the target domain.
                        If dcNames.Contains(computerFQDN) AndAlso ActiveDirectoryTools.GetComputerDnsDomainName() = targetDomainDnsName Then
                            ' no need to test if the local DC is accessible
                            _log.AddText($"Using local computer as a Domain Controller for the domain {targetDomainDnsName}.", True, NameOf(GetDCname))
                            dcName = computerFQDN
                        Else
                            _log.AddText($"Calling GetFirstValidDomainControllerAsync", True, NameOf(GetDCname))
                            Dim findBest As Task(Of String) = GetFirstValidDomainControllerAsync(dcNames)
                            dcName = findBest.GetAwaiter.GetResult
                        End If

                        If String.IsNullOrEmpty(dcName) Then
                            EventLog.WriteEntry(EventLogs.FenrirexCore, $"No Domain Controller could be contacted for the domain: {targetDomainDnsName}", EventLogEntryType.Error, 3497)
                            _log.AddText($"Throwing ActiveDirectoryObjectNotFoundException: No Domain Controller could be contacted for the domain: {targetDomainDnsName}", True, NameOf(GetDCname))
                            _log.AddLineBlank()
                            Throw New ActiveDirectoryObjectNotFoundException($"No Domain Controller could be contacted for the domain: {targetDomainDnsName}")
                        Else
                            _log.AddText($"Best DC for {targetDomainDnsName} found to be {dcName}", True, NameOf(GetDCname))
                            _log.AddText($"Adding Domain Controller name {dcName} to cache for domain {targetDomainDnsName}", True, NameOf(GetDCname))
                            Dim myDomainControllerStruct As DomainControllerStruct = Nothing
                            myDomainControllerStruct.lastUsed = Date.Now
                            myDomainControllerStruct.name = dcName
                            ' Only new choices are stored. lastUsed records when the DC was
                            ' selected, and the DirectoryEntry is left empty for
                            ' GetDCdirectoryEntry to create on first need.
                            _currentDomainControllers.Add(targetDomainDnsName, myDomainControllerStruct)
                            EventLog.WriteEntry(EventLogs.FenrirexCore, $"Using Domain Controller {dcName} for domain {targetDomainDnsName} since {myDomainControllerStruct.lastUsed.ToShortDateString} {myDomainControllerStruct.lastUsed.ToLongTimeString}", EventLogEntryType.Information, 1499)
                        End If
                    End If
                End If
            End SyncLock
            _log.AddText("SyncLock Off", True, NameOf(GetDCname))
        Else
            dcName = String.Empty
        End If

        _log.AddText($"Returning: {dcName}", True, NameOf(GetDCname))
        _log.AddLineBlank()
        Return dcName
    End Function

    Public Function GetDomainSearcher(domain As String, Optional searchRootPath As String = "") As DirectorySearcher
        _log.AddHeader1(NameOf(GetDomainSearcher))

        _log.AddText($"Received Values                domain: {domain}", True, NameOf(GetDomainSearcher))
        _log.AddText($"                       searchRootPath: {searchRootPath}", True, NameOf(GetDomainSearcher))
        If String.IsNullOrEmpty(domain) Then
            _log.AddLineBlank()
            Return Nothing
        End If

        If Not DomainMember Then
            WorkgroupException()
        End If

        Dim dcSearcher As DirectorySearcher = Nothing
        _log.AddText($"Online: {Online}", True, NameOf(GetDomainSearcher))
        If Online Then
            Dim targetDomainDnsName As String = If(domain.Contains("."), domain, GetDnsDomainNameFromNetBios(domain))
            _log.AddText($"Using DNS Domain Name: {targetDomainDnsName}", True, NameOf(GetDomainSearcher))

            Try
                If String.IsNullOrEmpty(searchRootPath) Then
                    dcSearcher = New DirectorySearcher(GetDCdirectoryEntry((targetDomainDnsName)))
                    _log.AddText($"Searcher created", True, NameOf(GetDomainSearcher))
                Else
                    _log.AddText($"Getting Domain Controller...", True, NameOf(GetDomainSearcher))
                    Dim targetDCname As String = GetDCname(targetDomainDnsName)
                    _log.AddText($"Using Domain Controller: {targetDCname}", True, NameOf(GetDomainSearcher))
                    Dim ldapPath As String = $"LDAP://{targetDCname}/{searchRootPath},{ActiveDirectoryTools.GetDistinguishedNameFromDNSdomain(targetDomainDnsName)}"
                    _log.AddText($"Connecting to path: {ldapPath}", True, NameOf(GetDomainSearcher))
                    Dim adEntry As New DirectoryEntry(ldapPath, Nothing, Nothing, AuthenticationTypes.ServerBind)
                    dcSearcher = New DirectorySearcher(adEntry)
                    ' The entry created here belongs to this searcher alone, so it is disposed
                    ' with the searcher. The cached entry used in the other branch is not, because
                    ' the cache still owns it.
                    AddHandler dcSearcher.Disposed, Sub(sender As Object, e As EventArgs) adEntry.Dispose()
                    _log.AddText($"Searcher created", True, NameOf(GetDomainSearcher))
                End If

                If DomainAccessTimeout.TotalSeconds > 0 Then
                    dcSearcher.ClientTimeout = DomainAccessTimeout
                    _log.AddText($"ClientTimeout: {DomainAccessTimeout.TotalSeconds} seconds", True, NameOf(GetDomainSearcher))
                Else
                    _log.AddText($"ClientTimeout: Disabled", True, NameOf(GetDomainSearcher))
                End If
            Catch ex As Exception
                EventLog.WriteEntry(EventLogs.FenrirexCore, $"Unable to access the domain {domain} for searching.{vbNewLine}{ex.Message}", EventLogEntryType.Error, 3525)
                _log.AddText($"Error: {ex}", True, NameOf(GetDomainSearcher))
                dcSearcher = Nothing
            End Try
        Else
            dcSearcher = Nothing
        End If

        _log.AddText($"Returning Searcher", True, NameOf(GetDomainSearcher))
        _log.AddLineBlank()
        Return dcSearcher
    End Function

    ''' <summary>
    ''' Lists the immediate children of entry that are containers, organizational units or
    ''' builtinDomain objects, as (display name, ADsPath, class) tuples. The listed built-in
    ''' containers and the Domain Controllers OU are skipped, compared exactly as the RDN text the
    ''' directory returns. Each child is disposed after use, so only strings are kept.
    ''' </summary>
    Public Function GetContainers(entry As DirectoryEntry) As List(Of Tuple(Of String, String, String))
        Dim containers As New List(Of Tuple(Of String, String, String))

        For Each child As DirectoryEntry In entry.Children
            Using child
                Dim schemaClassName As String = child.SchemaClassName
                Select Case schemaClassName
                    Case "container"

                        Select Case child.Name
                            Case "CN=Keys", "CN=Program Data", "CN=Computers", "CN=ForeignSecurityPrincipals", "CN=System", "CN=Fenrirex External"
                                'skip these built-in containers
                            Case Else
                                containers.Add(System.Tuple.Create(GetDisplayNameFromLdapName(child.Name), child.Path, child.SchemaClassName))
                        End Select

                    Case "organizationalUnit"

                        Select Case child.Name
                            Case "OU=Domain Controllers"
                                'skip this built-in organizational unit
                            Case Else
                                containers.Add(System.Tuple.Create(GetDisplayNameFromLdapName(child.Name), child.Path, child.SchemaClassName))
                        End Select

                    Case "builtinDomain"

                        containers.Add(System.Tuple.Create(GetDisplayNameFromLdapName(child.Name), child.Path, child.SchemaClassName))

                End Select
            End Using
        Next

        Return containers
    End Function

    ''' <summary>
    ''' Removes every CN= and OU= and the backslash escape before each listed special character, so
    ''' 'CN=Smith\, Jo' gives 'Smith, Jo'.
    ''' </summary>
    Private Function GetDisplayNameFromLdapName(ldapName As String) As String
        If Not ldapName.Contains("=") Then
            Throw New ArgumentException("ldapName must contain an ""="" character from a CN.", ldapName)
        End If

        Return ldapName.Replace("CN=", "").Replace("OU=", "").Replace("\,", ",").Replace("\\", "\").Replace("\#", "#").Replace("\+", "+").Replace("\<", "<").Replace("\>", ">").Replace("\;", ";").Replace("\""", """").Replace("\=", "=").Replace("\ ", " ")
    End Function

    ''' <summary>
    ''' Needs PrimaryDomainName, which comes from SetPrimaryDomainName or from UpdateCurrentGC.
    ''' Until it is set, this returns Nothing without contacting a server.
    ''' </summary>
    Public Function GetDomainPrimarySearcher() As DirectorySearcher
        _log.AddHeader1(NameOf(GetDomainPrimarySearcher))

        If Not DomainMember Then
            WorkgroupException()
        End If

        Dim dcSearcher As DirectorySearcher = Nothing

        If String.IsNullOrEmpty(PrimaryDomainName) Then
            _log.AddText($"PrimaryDomainName has not been found", True, NameOf(GetDomainPrimarySearcher))
        Else
            _log.AddText($"Online: {Online}", True, NameOf(GetDomainPrimarySearcher))
            If Online Then
                _log.AddText($"Calling GetDomainSearcher({PrimaryDomainName})", True, NameOf(GetDomainPrimarySearcher))
                dcSearcher = GetDomainSearcher(PrimaryDomainName, "")
            End If
        End If

        _log.AddText($"Returning searcher", True, NameOf(GetDomainPrimarySearcher))
        _log.AddLineBlank()
        Return dcSearcher
    End Function

    ''' <summary>
    ''' Searches the forest root domain named by the GC's RootDSE. It returns Nothing when offline,
    ''' when RootDomainName is still empty, or when GetDomainSearcher fails.
    ''' </summary>
    Public Function GetDomainRootSearcher() As DirectorySearcher
        _log.AddHeader1(NameOf(GetDomainRootSearcher))

        If Not DomainMember Then
            WorkgroupException()
        End If

        Dim dcSearcher As DirectorySearcher = Nothing
        _log.AddText($"Online: {Online}", True, NameOf(GetDomainRootSearcher))
        If Online Then
            _log.AddText($"Calling GetDomainSearcher({RootDomainName})", True, NameOf(GetDomainRootSearcher))
            dcSearcher = GetDomainSearcher(RootDomainName, "")
        End If

        _log.AddText($"Returning searcher", True, NameOf(GetDomainRootSearcher))
        _log.AddLineBlank()
        Return dcSearcher
    End Function

    ''' <summary>
    ''' Targets the domain this computer belongs to, reading the name again rather than using
    ''' ComputerDomainName.
    ''' </summary>
    Public Function GetDomainMemberSearcher() As DirectorySearcher
        _log.AddHeader1(NameOf(GetDomainMemberSearcher))

        If Not DomainMember Then
            WorkgroupException()
        End If

        Dim dcSearcher As DirectorySearcher = Nothing
        _log.AddText($"Online: {Online}", True, NameOf(GetDomainMemberSearcher))
        If Online Then
            Dim targetDomainDnsName = ActiveDirectoryTools.GetComputerDnsDomainName()
            _log.AddText($"Calling GetDomainSearcher({targetDomainDnsName})", True, NameOf(GetDomainMemberSearcher))
            dcSearcher = GetDomainSearcher(targetDomainDnsName, "")
        End If

        _log.AddText($"Returning searcher", True, NameOf(GetDomainMemberSearcher))
        _log.AddLineBlank()
        Return dcSearcher
    End Function

    ''' <summary>
    ''' Each call first runs UpdateCurrentGC, so it may renew the GC choice and probe servers, and
    ''' errors from that step propagate. The searcher wraps the shared cached GC entry and does not
    ''' own it. Any later failure, including the exception thrown just below, is caught, logged as
    ''' an event and returned as Nothing, so callers must test for Nothing.
    ''' </summary>
    Public Function GetGlobalCatalogSearcher() As DirectorySearcher
        _log.AddHeader1(NameOf(GetGlobalCatalogSearcher))

        If Not DomainMember Then
            WorkgroupException()
        End If

        _log.AddText("Calling UpdateCurrentGC", True, NameOf(GetGlobalCatalogSearcher))
        UpdateCurrentGC()
        _log.AddText($"Using GC: {CurrentGCName}", True, NameOf(GetGlobalCatalogSearcher))
        _log.AddText($"Online: {Online}", True, NameOf(GetGlobalCatalogSearcher))
        Dim gcSearcher As DirectorySearcher
        If Online Then
            Try
                _log.AddText($"Using Global Catalog: {CurrentGCName}", True, NameOf(GetGlobalCatalogSearcher))
                If String.IsNullOrEmpty(CurrentGCName) OrElse _globalCatalogDirectoryEntry Is Nothing Then
                    _log.AddText("Error: No Global Catalog could be found.", True, NameOf(GetGlobalCatalogSearcher))
                    Throw New ApplicationException("No Global Catalog could be found.")
                Else
                    SyncLock _lock
                        _log.AddText("SyncLock On", True, NameOf(GetGlobalCatalogSearcher))
                        gcSearcher = New DirectorySearcher(_globalCatalogDirectoryEntry)
                        _log.AddText("Searcher created", True, NameOf(GetGlobalCatalogSearcher))
                    End SyncLock
                    _log.AddText("SyncLock Off", True, NameOf(GetGlobalCatalogSearcher))

                    If DomainAccessTimeout.TotalSeconds > 0 Then
                        gcSearcher.ClientTimeout = DomainAccessTimeout
                        _log.AddText($"ClientTimeout: {DomainAccessTimeout.TotalSeconds} seconds", True, NameOf(GetGlobalCatalogSearcher))
                    Else
                        _log.AddText($"ClientTimeout: Disabled", True, NameOf(GetGlobalCatalogSearcher))
                    End If
                End If
            Catch ex As Exception
                EventLog.WriteEntry(EventLogs.FenrirexCore, $"Unable to access a Global Catalog for searching.{vbNewLine}{ex.Message}", EventLogEntryType.Error, 3526)
                _log.AddText($"Error: {ex}", True, NameOf(GetGlobalCatalogSearcher))
                gcSearcher = Nothing
            End Try
        Else
            gcSearcher = Nothing
        End If

        _log.AddText($"Returning searcher", True, NameOf(GetGlobalCatalogSearcher))
        _log.AddLineBlank()
        Return gcSearcher
    End Function

    ''' <summary>
    ''' Returns the GUID of the configuration container, read once and cached for the instance's
    ''' lifetime; Reset does not clear it.
    ''' </summary>
    Public Function GetForestConfigurationGuid() As String
        _log.AddHeader1(NameOf(GetForestConfigurationGuid))

        If String.IsNullOrEmpty(_directoryId) Then
            Using directoryEntry As DirectoryEntry = GetConfigurationDirectoryEntry()
                _log.AddText($"directoryEntry Path: {directoryEntry.Path}", True, NameOf(GetForestConfigurationGuid))
                _directoryId = directoryEntry.Guid.ToString
            End Using
        Else
            _log.AddText("DirectoryID already exists.", True, NameOf(GetForestConfigurationGuid))
        End If

        _log.AddText($"Returning: {_directoryId}", True, NameOf(GetForestConfigurationGuid))
        _log.AddLineBlank()
        Return _directoryId
    End Function

    ''' <summary>
    ''' Returns a new entry that the caller owns and must dispose. It binds over LDAP rather than GC
    ''' to the current GC server, at CN=Configuration under the root naming context that
    ''' UpdateCurrentGC fills. Offline or on error, the result is Nothing.
    ''' </summary>
    Private Function GetConfigurationDirectoryEntry() As DirectoryEntry
        _log.AddHeader2(NameOf(GetConfigurationDirectoryEntry))

        If Not DomainMember Then
            WorkgroupException()
        End If

        _log.AddText("Calling UpdateCurrentGC", True, NameOf(GetConfigurationDirectoryEntry))
        UpdateCurrentGC()
        _log.AddText($"Using GC: {CurrentGCName}", True, NameOf(GetConfigurationDirectoryEntry))
        _log.AddText($"Online: {Online}", True, NameOf(GetConfigurationDirectoryEntry))
        Dim dirEntry As DirectoryEntry
        If Online Then
            Try
                If String.IsNullOrEmpty(CurrentGCName) Then
                    _log.AddText("Error: No Global Catalog could be found.", True, NameOf(GetConfigurationDirectoryEntry))
                    Throw New ApplicationException("No Global Catalog could be found.")
                Else
                    Dim ldapPath As String = $"LDAP://{CurrentGCName}/CN=Configuration,{RootDomainNamingContext}"
                    _log.AddText($"Connecting to path: {ldapPath}", True, NameOf(GetConfigurationDirectoryEntry))
                    dirEntry = New DirectoryEntry(ldapPath, Nothing, Nothing, AuthenticationTypes.ServerBind)
                    _log.AddText("Directory entry created", True, NameOf(GetConfigurationDirectoryEntry))
                End If
            Catch ex As Exception
                EventLog.WriteEntry(EventLogs.FenrirexCore, $"Unable to access LDAP://{CurrentGCName}/CN=Configuration,{RootDomainNamingContext} entry.{vbNewLine}{ex.Message}", EventLogEntryType.Error, 3529)
                _log.AddText($"Error: {ex}", True, NameOf(GetConfigurationDirectoryEntry))
                dirEntry = Nothing
            End Try
        Else
            dirEntry = Nothing
        End If

        _log.AddText("Returning directory entry", True, NameOf(GetConfigurationDirectoryEntry))
        _log.AddLineBlank()
        Return dirEntry
    End Function

    ''' <summary>
    ''' Works like GetConfigurationDirectoryEntry but one level lower, at CN=Partitions, where
    ''' LoadForestDomainNames searches for crossRef objects and GetForestUpnSuffixesUnhandled reads
    ''' uPNSuffixes.
    ''' </summary>
    Private Function GetConfigurationPartitionDirectoryEntry() As DirectoryEntry
        _log.AddHeader2(NameOf(GetConfigurationPartitionDirectoryEntry))

        If Not DomainMember Then
            WorkgroupException()
        End If

        _log.AddText("Calling UpdateCurrentGC", True, NameOf(GetConfigurationPartitionDirectoryEntry))
        UpdateCurrentGC()
        _log.AddText($"Using GC: {CurrentGCName}", True, NameOf(GetConfigurationPartitionDirectoryEntry))
        _log.AddText($"Online: {Online}", True, NameOf(GetConfigurationPartitionDirectoryEntry))
        Dim dirEntry As DirectoryEntry
        If Online Then
            Try
                If String.IsNullOrEmpty(CurrentGCName) Then
                    _log.AddText("Error: No Global Catalog could be found.", True, NameOf(GetConfigurationPartitionDirectoryEntry))
                    Throw New ApplicationException("No Global Catalog could be found.")
                Else
                    Dim ldapPath As String = $"LDAP://{CurrentGCName}/CN=Partitions,CN=Configuration,{RootDomainNamingContext}"
                    _log.AddText($"Connecting to path: {ldapPath}", True, NameOf(GetConfigurationPartitionDirectoryEntry))
                    dirEntry = New DirectoryEntry(ldapPath, Nothing, Nothing, AuthenticationTypes.ServerBind)
                    _log.AddText("Directory entry created", True, NameOf(GetConfigurationPartitionDirectoryEntry))
                End If
            Catch ex As Exception
                EventLog.WriteEntry(EventLogs.FenrirexCore, $"Unable to access LDAP://{CurrentGCName}/CN=Partitions,CN=Configuration,{RootDomainNamingContext} entry.{vbNewLine}{ex.Message}", EventLogEntryType.Error, 3528)
                _log.AddText($"Error: {ex}", True, NameOf(GetConfigurationPartitionDirectoryEntry))
                dirEntry = Nothing
            End Try
        Else
            dirEntry = Nothing
        End If

        _log.AddText("Returning directory entry", True, NameOf(GetConfigurationPartitionDirectoryEntry))
        _log.AddLineBlank()
        Return dirEntry
    End Function

    ''' <summary>
    ''' Returns Nothing when offline or on error. Its SearchRoot is a new entry that
    ''' LoadForestDomainNames disposes explicitly.
    ''' </summary>
    Private Function GetConfigurationPartitionSearcher() As DirectorySearcher
        _log.AddHeader2(NameOf(GetConfigurationPartitionSearcher))

        If Not DomainMember Then
            WorkgroupException()
        End If

        _log.AddText($"Online: {Online}", True, NameOf(GetConfigurationPartitionSearcher))
        Dim cpSearcher As DirectorySearcher
        If Online Then
            Try
                _log.AddText("Calling GetConfigurationPartitionDirectoryEntry", True, NameOf(GetConfigurationPartitionSearcher))
                ' GetConfigurationPartitionDirectoryEntry runs UpdateCurrentGC, so building this
                ' searcher can itself reselect the GC.
                cpSearcher = New DirectorySearcher(GetConfigurationPartitionDirectoryEntry)
                _log.AddText("Searcher created", True, NameOf(GetConfigurationPartitionSearcher))

                If _DomainAccessTimeout.TotalSeconds > 0 Then
                    cpSearcher.ClientTimeout = _DomainAccessTimeout
                    _log.AddText($"ClientTimeout: {_DomainAccessTimeout.TotalSeconds} seconds", True, NameOf(GetConfigurationPartitionSearcher))
                Else
                    _log.AddText($"ClientTimeout: Disabled", True, NameOf(GetConfigurationPartitionSearcher))
                End If
            Catch ex As Exception
                EventLog.WriteEntry(EventLogs.FenrirexCore, $"Unable to access the domain {RootDomainName} for searching.{vbNewLine}{ex.Message}", EventLogEntryType.Error, 3527)
                _log.AddText($"Error: {ex}", True, NameOf(GetConfigurationPartitionSearcher))
                cpSearcher = Nothing
            End Try
        Else
            cpSearcher = Nothing
        End If

        _log.AddText("Returning searcher", True, NameOf(GetConfigurationPartitionSearcher))
        _log.AddLineBlank()
        Return cpSearcher
    End Function

    ''' <summary>
    ''' Looks up a dotted name and returns empty or undotted input unchanged. The DNS name is
    ''' lower-cased before IndexOf, so the lookup depends on DomainDnsNames holding lower-case names
    ''' at the same index as their NetBIOS names.
    ''' </summary>
    Public Function GetNetBiosDomainNameFromDns(dnsDomainName As String) As String
        _log.AddHeader1(NameOf(GetNetBiosDomainNameFromDns))
        _log.AddText($"Received Values   dnsDomainName: {dnsDomainName}", True, NameOf(GetNetBiosDomainNameFromDns))

        If String.IsNullOrEmpty(dnsDomainName) OrElse Not dnsDomainName.Contains(".") Then
            Return dnsDomainName
        End If

        If Not DomainMember Then
            WorkgroupException()
        End If

        Dim dnsDomainNameIndex As Integer = DomainDnsNames.IndexOf(dnsDomainName.ToLower)
        Dim netBiosDomainName As String = _DomainNetBiosNames(dnsDomainNameIndex)
        _log.AddText($"Returning: {netBiosDomainName}", True, NameOf(GetNetBiosDomainNameFromDns))
        _log.AddLineBlank()
        Return netBiosDomainName
    End Function

    ''' <summary>
    ''' Rewrites a path so it names a server explicitly: LDAP paths get a DC of the domain the path
    ''' belongs to, and GC paths get the current GC. The prefix test ignores case. A path with
    ''' neither prefix, or any path while offline, yields an empty string.
    ''' </summary>
    Public Function GetLdapPathWithServerFqdn(LDAPPath As String) As String
        _log.AddHeader1(NameOf(GetLdapPathWithServerFqdn))
        _log.AddText($"Received Values              LDAPPath: {LDAPPath}", True, NameOf(GetLdapPathWithServerFqdn))

        If Not DomainMember Then
            WorkgroupException()
        End If

        _log.AddText($"Online: {Online}", True, NameOf(GetLdapPathWithServerFqdn))
        Dim newLDAPpath As String
        If Online Then
            Dim serverFQDN As String
            If InStr(LDAPPath, "LDAP://", CompareMethod.Text) <> 0 Then
                Dim targetDomain As String = ActiveDirectoryTools.GetDNSdomainFromLDAPpath(LDAPPath)
                _log.AddText($"domain: {targetDomain}", True, NameOf(GetLdapPathWithServerFqdn))
                ' GetDCname may probe servers, and it throws when no DC of that domain answers.
                serverFQDN = GetDCname(targetDomain)
                _log.AddText($"serverFQDN: {serverFQDN}", True, NameOf(GetLdapPathWithServerFqdn))

                Dim ldapServerOU As String = LDAPPath.Replace("LDAP://", "")
                ' A serverless path has no unescaped '/' after the prefix and is kept whole.
                ' Otherwise the text after the first '/' survives.
                ldapServerOU = ActiveDirectoryTools.RemoveServerFromPath(ldapServerOU)

                newLDAPpath = $"LDAP://{serverFQDN}/{ldapServerOU}"
            ElseIf InStr(LDAPPath, "GC://", CompareMethod.Text) <> 0 Then
                serverFQDN = CurrentGCName
                _log.AddText($"serverFQDN: {serverFQDN}", True, NameOf(GetLdapPathWithServerFqdn))

                Dim ldapServerOU As String = LDAPPath.Replace("GC://", "")
                ldapServerOU = ActiveDirectoryTools.RemoveServerFromPath(ldapServerOU)

                newLDAPpath = $"GC://{serverFQDN}/{ldapServerOU}"
            Else
                newLDAPpath = String.Empty
            End If
        Else
            newLDAPpath = String.Empty
        End If

        _log.AddText($"Returning: {newLDAPpath}", True, NameOf(GetLdapPathWithServerFqdn))
        _log.AddLineBlank()
        Return newLDAPpath
    End Function

    ''' <summary>
    ''' Inverse of GetNetBiosDomainNameFromDns. Dotted input is returned unchanged; NetBIOS input is
    ''' upper-cased and mapped by position; unknown or empty input yields an empty string.
    ''' </summary>
    Public Function GetDnsDomainNameFromNetBios(netBiosDomainName As String) As String
        _log.AddHeader1(NameOf(GetDNSDomainNameFromNetBios))

        _log.AddText($"Received Values netBiosDomainName: {netBiosDomainName}", True, NameOf(GetDnsDomainNameFromNetBios))
        Dim dnsDomainName As String = String.Empty
        If Not String.IsNullOrEmpty(netBiosDomainName) Then
            If netBiosDomainName.Contains(".") Then
                dnsDomainName = netBiosDomainName
            Else
                If Not DomainMember Then
                    WorkgroupException()
                End If

                Dim netBiosDomainNameIndex As Integer = DomainNetBiosNames.IndexOf(netBiosDomainName.ToUpper)
                dnsDomainName = If(netBiosDomainNameIndex = -1, String.Empty, _DomainDnsNames(netBiosDomainNameIndex))
            End If
        End If

        _log.AddText($"Returning: {dnsDomainName}", True, NameOf(GetDnsDomainNameFromNetBios))
        _log.AddLineBlank()
        Return dnsDomainName
    End Function

    ''' <summary>
    ''' Finds a computer's DNS domain. A dotted name is answered from its own text, while a short
    ''' name is searched for in the GC; any non-empty answer is cached under the lower-cased name.
    ''' </summary>
    Public Function GetDnsDomainNameFromComputerName(computerName As String) As String
        _log.AddHeader1("GetDomainNameFromComputerName")

        _log.AddText($"Received Values      computerName: {computerName}", True, NameOf(GetDnsDomainNameFromComputerName))
        Dim domainName As String = String.Empty

        If Not String.IsNullOrEmpty(computerName) Then
            computerName = computerName.ToLower

            If _computerDomainsCache.ContainsKey(computerName) Then
                _log.AddText($"Entry found in cache: {computerName}", True, NameOf(GetDnsDomainNameFromComputerName))
                domainName = _computerDomainsCache(computerName).ToString
            Else
                If computerName.Contains(".") Then
                    For Each shortDnsDomainName In DomainDnsNames
                        ' Example: 'pc1.sales.corp.com' yields the suffix 'sales.corp.com', which
                        ' is returned whether or not it is one of the loaded domains.
                        If computerName.Substring(computerName.IndexOf(".") + 1) = shortDnsDomainName Then
                            domainName = shortDnsDomainName
                            _log.AddText($"Found Domain Name: {domainName}", True, NameOf(GetDnsDomainNameFromComputerName))
                            Exit For
                        End If
                    Next

                    If String.IsNullOrEmpty(domainName) Then
                        domainName = computerName.Substring(computerName.IndexOf(".") + 1)
                    End If
                Else
                    ' The backslash is escaped first so the backslashes added for *, (, ) and NUL
                    ' are not escaped a second time. These are the hex escapes that LDAP filters
                    ' use for special characters.
                    Dim escapedComputerName As String = computerName.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
                    Using adSearcher As DirectorySearcher = GetGlobalCatalogSearcher()
                        If adSearcher IsNot Nothing Then
                            adSearcher.SearchScope = SearchScope.Subtree
                            adSearcher.Filter = $"(&(objectClass=computer)(cn={escapedComputerName}))"
                            adSearcher.PropertyNamesOnly = True
                            adSearcher.FindAll()

                            Using mySearchResultCollection As SearchResultCollection = adSearcher.FindAll
                                _log.AddText($"mySearchResultCollection.Count: {mySearchResultCollection.Count}", True, NameOf(GetDnsDomainNameFromComputerName))
                                ' Only exactly one matching computer is accepted. Zero or several
                                ' hits leave the result empty, so nothing is cached.
                                If mySearchResultCollection.Count = 1 Then
                                    Dim dn As String = mySearchResultCollection(0).Path
                                    _log.AddText($"dn: {dn}", True, NameOf(GetDnsDomainNameFromComputerName))
                                    domainName = ActiveDirectoryTools.GetDNSdomainFromLDAPpath(dn)
                                End If
                            End Using
                        End If
                    End Using
                End If

                ' Only non-empty answers are cached, so failed lookups are retried on every call,
                ' while cached entries last until Reset.
                If Not String.IsNullOrEmpty(domainName) Then
                    _log.AddText($"Caching entry: {computerName} - {domainName}", True, NameOf(GetDnsDomainNameFromComputerName))
                    _computerDomainsCache.Add(computerName, domainName)
                End If
            End If
        End If

        _log.AddText($"Returning: {domainName}", True, NameOf(GetDnsDomainNameFromComputerName))
        _log.AddLineBlank()

        Return domainName
    End Function

    ''' <summary>
    ''' Always throws ApplicationException. Callers use it as a guard and rely on it never
    ''' returning.
    ''' </summary>
    Private Sub WorkgroupException()
        _log.AddHeader2(NameOf(WorkgroupException))
        _log.AddText($"DomainMember: {DomainMember}", True, NameOf(WorkgroupException))
        _log.AddText("Throwing exception: Unable to process request on a workgroup based machine.", True, NameOf(WorkgroupException))
        _log.AddLineBlank()
        Throw New ApplicationException("Unable to process request on a workgroup based machine.")
    End Sub

    ''' <summary>
    ''' Registers the event source under the Application log when it is absent, then obtains the
    ''' shared log file once from the Singleton. Any failure is logged as an event and rethrown,
    ''' which makes the constructor fail as well.
    ''' </summary>
    Private Sub InitialiseLog()
        Try
            If Not EventLog.SourceExists(EventLogs.FenrirexCore) Then
                EventLog.CreateEventSource(EventLogs.FenrirexCore, "Application")
            End If

            If _log Is Nothing Then
                _log = Singleton.Instance().GetLogfile(LogfileName, False)

                _log.AddHeader1("Fenrirex Active Directory Domain Controller Manager Log")
                _log.AddText($"   LoggingFolder    : {_log.LogFilePath}", True, NameOf(InitialiseLog))
                _log.AddLineBlank()
            End If
        Catch ex As Exception
            EventLog.WriteEntry(EventLogs.FenrirexCore, $"An unexpected error occurred initialising the log file.{vbNewLine}{ex.Message}", EventLogEntryType.Error, 3509)
            Throw New ApplicationException("An unexpected error occurred initialising the log file.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a probe for every candidate at once and returns the first non-Nothing result in
    ''' completion order, cancelling the shared token so unfinished probes give up. It returns
    ''' Nothing when the list is empty or every probe fails. Example: probes for gc1 (fails
    ''' quickly), gc2 (answers after 2 s) and gc3 (answers after 5 s) yield gc2.
    ''' </summary>
    Private Async Function GetFirstValidGlobalCatalogAsync(gcNames As List(Of String)) As Task(Of String)
        If gcNames Is Nothing Then Throw New ArgumentNullException(NameOf(gcNames))

        Dim bestGc As String
        Dim retryTasks As New List(Of Task(Of String))
        Using retryTokenSource As New CancellationTokenSource

            For Each gcName In gcNames
                Dim gcTask As Task(Of String) = TestGlobalCatalogAsync(gcName, retryTokenSource.Token)
                retryTasks.Add(gcTask)
            Next

            Do While retryTasks.Count > 0
                Dim gcTask As Task(Of String) = Await Task.WhenAny(retryTasks.ToArray).ConfigureAwait(False)

                retryTasks.Remove(gcTask)

                ' TestGlobalCatalogAsync catches every exception and returns Nothing instead, so
                ' GetResult here only reads the completed value.
                If gcTask.GetAwaiter.GetResult IsNot Nothing Then
                    retryTokenSource.Cancel()
                    bestGc = gcTask.Result
                    Exit Do
                End If
            Loop
        End Using

        Return bestGc
    End Function

    ''' <summary>
    ''' Runs the same first-to-answer race as GetFirstValidGlobalCatalogAsync, using LDAP RootDSE
    ''' probes of domain controllers.
    ''' </summary>
    Private Async Function GetFirstValidDomainControllerAsync(dcNames As List(Of String)) As Task(Of String)
        If dcNames Is Nothing Then Throw New ArgumentNullException(NameOf(dcNames))

        Dim bestDc As String
        Dim retryTasks As New List(Of Task(Of String))
        Using retryTokenSource As New CancellationTokenSource

            For Each dcName In dcNames
                Dim dcTask As Task(Of String) = TestDomainControllerAsync(dcName, retryTokenSource.Token)
                retryTasks.Add(dcTask)
            Next

            Do While retryTasks.Count > 0
                Dim dcTask As Task(Of String) = Await Task.WhenAny(retryTasks.ToArray).ConfigureAwait(False)

                retryTasks.Remove(dcTask)

                If dcTask.GetAwaiter.GetResult IsNot Nothing Then
                    retryTokenSource.Cancel()
                    bestDc = dcTask.Result
                    Exit Do
                End If
            Loop
        End Using

        Return bestDc
    End Function

    ''' <summary>
    ''' Binds to the server's GC RootDSE on a pool thread and returns its lower-cased dnsHostName.
    ''' That name may differ from the one probed, and it is what becomes CurrentGCName. Every
    ''' failure, including cancellation, returns Nothing.
    ''' </summary>
    Private Async Function TestGlobalCatalogAsync(gcName As String, token As CancellationToken) As Task(Of String)
        _log.AddHeader2(NameOf(TestGlobalCatalogAsync))
        _log.AddText($"Received Value                 gcName: {gcName}", True, NameOf(TestGlobalCatalogAsync))

        If String.IsNullOrEmpty(gcName) Then
            _log.AddLineBlank()
            Return Nothing
        End If

        gcName = gcName.ToLower

        Try
            Dim configLDAP As String = $"GC://{gcName}/RootDSE"
            _log.AddText($"Connecting to path: {configLDAP}", True, NameOf(TestGlobalCatalogAsync))
            ' The token only stops the work from starting; a bind already under way runs to
            ' completion. The cancellation check after the await then turns that late result into
            ' Nothing.
            Dim dnsHostName As String = Await Task.Run(Of String)(
                Function()
                    Using adEntry As New DirectoryEntry(configLDAP, Nothing, Nothing, AuthenticationTypes.ServerBind)
                        _log.AddText($"Getting dnsHostName", True, NameOf(TestGlobalCatalogAsync))
                        Dim _dnsHostName As String = adEntry.Properties("dnsHostName").Value.ToString.ToLower
                        _log.AddText($"Found dnsHostName: {_dnsHostName}", True, NameOf(TestGlobalCatalogAsync))
                        Return _dnsHostName
                    End Using
                End Function,
            token).ConfigureAwait(False)

            token.ThrowIfCancellationRequested()

            If gcName <> dnsHostName Then
                _log.AddText($"Warning: DNS name mismatch. The GC name {gcName} was connected to but {dnsHostName} was returned from AD.", True, NameOf(TestGlobalCatalogAsync))
            End If

            _log.AddText($"Returning: {dnsHostName}", True, NameOf(TestGlobalCatalogAsync))
            _log.AddLineBlank()

            Return dnsHostName
        Catch ex As TaskCanceledException
            _log.AddText($"Task Canceled connecting to {gcName}", True, NameOf(TestGlobalCatalogAsync))
            _log.AddLineBlank()
            Return Nothing
        Catch cex As OperationCanceledException
            _log.AddText($"Operation Canceled connecting to {gcName}", True, NameOf(TestGlobalCatalogAsync))
            _log.AddLineBlank()
            Return Nothing
        Catch comEx As System.Runtime.InteropServices.COMException
            _log.AddText($"COM Error connecting to {gcName}: {comEx.Message}", True, NameOf(TestGlobalCatalogAsync))
            _log.AddLineBlank()
            Return Nothing
        Catch ex As Exception
            _log.AddText($"Error connecting to {gcName}: {ex}", True, NameOf(TestGlobalCatalogAsync))
            _log.AddLineBlank()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Works like TestGlobalCatalogAsync but binds over LDAP to a domain controller's RootDSE.
    ''' </summary>
    Private Async Function TestDomainControllerAsync(dcName As String, token As CancellationToken) As Task(Of String)
        _log.AddHeader2(NameOf(TestDomainControllerAsync))
        _log.AddText($"Received Value                 dcName: {dcName}", True, NameOf(TestDomainControllerAsync))

        If String.IsNullOrEmpty(dcName) Then
            _log.AddLineBlank()
            Return Nothing
        End If

        dcName = dcName.ToLower

        Try
            Dim configLDAP As String = $"LDAP://{dcName}/RootDSE"
            _log.AddText($"Connecting to path: {configLDAP}", True, NameOf(TestDomainControllerAsync))
            Dim dnsHostName As String = Await Task.Run(Of String)(
                Function()
                    Using adEntry As New DirectoryEntry(configLDAP, Nothing, Nothing, AuthenticationTypes.ServerBind)
                        Return adEntry.Properties("dnsHostName").Value.ToString.ToLower
                    End Using
                End Function,
            token).ConfigureAwait(False)

            token.ThrowIfCancellationRequested()

            If dcName <> dnsHostName Then
                _log.AddText($"Warning: DNS name mismatch. The DC name {dcName} was connected to but {dnsHostName} was returned from AD.", True, NameOf(TestDomainControllerAsync))
            End If

            _log.AddText($"Returning: {dnsHostName}", True, NameOf(TestDomainControllerAsync))
            _log.AddLineBlank()

            Return dnsHostName
        Catch ex As TaskCanceledException
            _log.AddText("Task Canceled", True, NameOf(TestDomainControllerAsync))
            _log.AddLineBlank()
            Return Nothing
        Catch cex As OperationCanceledException
            _log.AddText("Operation Canceled", True, NameOf(TestDomainControllerAsync))
            _log.AddLineBlank()
            Return Nothing
        Catch comEx As System.Runtime.InteropServices.COMException
            _log.AddText($"COM Error: {comEx.Message}", True, NameOf(TestDomainControllerAsync))
            _log.AddLineBlank()
            Return Nothing
        Catch ex As Exception
            _log.AddText($"Error: {ex}", True, NameOf(TestDomainControllerAsync))
            _log.AddLineBlank()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Cache entry for one domain's chosen DC: its name, a lazily created domain-root binding, and
    ''' the selection time used for expiry. As a structure, it is copied on every read from the
    ''' dictionary.
    ''' </summary>
    Private Structure DomainControllerStruct
        Public name As String
        Public directoryEntry As DirectoryEntry
        Public lastUsed As DateTime
    End Structure
End Class
