' Keeps track of which Active Directory global catalog and domain controllers this machine talks
' to, and caches forest-wide names read through them. After construction, Load (or Reset) picks a
' global catalog through UpdateCurrentGC, which races connection tests across candidate servers,
' then fills the domain DNS and NetBIOS name lists, the forest domain controller list and the UPN
' suffix list. Later queries reuse those lists and the cached GC and per-domain DC choices, and
' pick a server again once DomainControllerRefreshTime has passed since it was chosen. Loading and
' searching steps share one lock across all instances, and a COMException while loading triggers a
' single Reset and retry.
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' On a machine without a computer DNS domain, the guarded methods throw through WorkgroupException
''' before touching the directory; name lookups that rely on the lists filled by Load see empty
''' lists until Load has run while online.
''' </summary>
Public Class DomainControllerManager
    ''' <summary>
    ''' A value type: reading an entry out of _currentDomainControllers yields a copy, so
    ''' GetDCdirectoryEntry adds a directory entry by building a new struct and replacing the
    ''' dictionary item rather than assigning to the copy.
    ''' </summary>
    Private Structure DomainControllerStruct
        Dim name As String
        Dim directoryEntry As DirectoryEntry
        ''' <summary>
        ''' Set once when GetDCname picks the server and never updated on later lookups, so a cache
        ''' entry expires DomainControllerRefreshTime after selection, not after last use.
        ''' </summary>
        Dim lastUsed As DateTime
    End Structure

    Private Const LogfileName As String = "FenrirexDomainControllerManager-{0}.log"
    Private _log As Logfile
    ''' <summary>
    ''' Shared, so every instance of the manager serialises its loading and searching on the same
    ''' monitor; SyncLock is re-entrant, which lets Load hold it while the nested Get...Unhandled
    ''' methods lock it again.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object
    ''' <summary>
    ''' Cached forest configuration GUID; filled on the first successful GetForestConfigurationGuid
    ''' call and kept even across Reset.
    ''' </summary>
    Private _directoryId As String
    ''' <summary>
    ''' True only while Reset runs Load; a second Reset requested from within that Load throws
    ''' instead of recursing, which caps the COMException retry chain at one reset.
    ''' </summary>
    Private _resetInProgress As Boolean
    ''' <summary>
    ''' Candidate global catalog host names, either discovered in the forest (lowercased) or copied
    ''' from DomainGCs as given; UpdateCurrentGC copies it before removing the local machine, so
    ''' this list itself keeps every candidate.
    ''' </summary>
    Private _targetGlobalCatalogNames As New List(Of String)
    Private _targetGlobalCatalogRefreshTime As TimeSpan = TimeSpan.FromHours(24)
    ''' <summary>
    ''' Starts at Date.MinValue so the first LoadTargetGlobalCatalogServerNames call always treats
    ''' the list as expired.
    ''' </summary>
    Private _lastTargetGlobalCatalogRefresh As DateTime = Date.MinValue
    ''' <summary>
    ''' Host name of the selected global catalog as reported by that server's own rootDSE
    ''' dnsHostName, or the local FQDN when the local machine is chosen; empty means no selection.
    ''' </summary>
    Private _CurrentGCName As String
    Private _globalCatalogDirectoryEntry As DirectoryEntry
    ''' <summary>
    ''' Per-domain cache of the chosen domain controller, keyed by DNS domain name; entries are
    ''' added only by GetDCname and removed on expiry or Reset, which also dispose any directory
    ''' entry they hold.
    ''' </summary>
    Private _currentDomainControllers As New Dictionary(Of String, DomainControllerStruct)
    ''' <summary>
    ''' Time the current GC was selected; Date.MinValue makes the next UpdateCurrentGC see an
    ''' expired selection.
    ''' </summary>
    Private _lastUsedGC As DateTime = Date.MinValue
    ''' <summary>
    ''' Maps lowercased computer names to DNS domain names; only non-empty answers are stored, and
    ''' entries live until Reset.
    ''' </summary>
    Private _computerDomainsCache As New Dictionary(Of String, String)
    ''' <summary>
    ''' Pairs of (DNS domain, lowercased DC host name) for each domain controller found in the
    ''' forest; stays Nothing until an online Load fills it.
    ''' </summary>
    Private _forestDomainControllerNames As List(Of Tuple(Of String, String))
    Private _DomainControllerRefreshTime As TimeSpan
    Private _DomainAccessTimeout As TimeSpan
    Private _DomainGCs() As String
    Private _DomainDCs() As String
    Private _Online As Boolean
    Private _DomainMember As Boolean
    Private _RootDomainName As String
    ''' <summary>
    ''' Filled by UpdateCurrentGC's service connection point search or by SetPrimaryDomainName, and
    ''' not cleared by Reset.
    ''' </summary>
    Private _PrimaryDomainName As String
    Private _ComputerDomainName As String
    ''' <summary>
    ''' Read from the GC's rootDSE only while empty, and used to build the configuration and
    ''' partitions paths.
    ''' </summary>
    Private _RootDomainNamingContext As String
    ''' <summary>
    ''' Index-aligned with _DomainNetBiosNames: position i in both lists describes the same domain,
    ''' which both name translation functions rely on.
    ''' </summary>
    Private _DomainDnsNames As New List(Of String)
    Private _DomainNetBiosNames As New List(Of String)
    ''' <summary>
    ''' Replaced wholesale by LoadForestUpnSuffixes with the values of the uPNSuffixes attribute on
    ''' the partitions container; compared case-insensitively by IsUpnSuffix and IsDomainBasedUpn.
    ''' </summary>
    Private _ForestUpnSuffixes As New List(Of String)

    Public ReadOnly Property CurrentGCName As String
        Get
            Return _CurrentGCName
        End Get
    End Property

    ''' <summary>
    ''' Age limit for both the selected global catalog and each cached domain controller; once
    ''' Date.Now minus the selection time reaches this value, the next lookup picks a server again.
    ''' Example: with one hour and a DC chosen at 10:00, a call at 10:59 reuses it and a call at
    ''' 11:00 tests the candidates again.
    ''' </summary>
    Public Property DomainControllerRefreshTime As TimeSpan
        Set(value As TimeSpan)
            _DomainControllerRefreshTime = value
        End Set
        Get
            Return _DomainControllerRefreshTime
        End Get
    End Property

    ''' <summary>
    ''' Applied as DirectorySearcher.ClientTimeout only when it is more than zero seconds; zero or
    ''' negative leaves the searcher's default time limit in place.
    ''' </summary>
    Public Property DomainAccessTimeout As TimeSpan
        Set(value As TimeSpan)
            _DomainAccessTimeout = value
        End Set
        Get
            Return _DomainAccessTimeout
        End Get
    End Property

    ''' <summary>
    ''' When not Nothing, these host names replace forest discovery entirely as the global catalog
    ''' candidates.
    ''' </summary>
    Public Property DomainGCs As String()
        Set(value As String())
            _DomainGCs = value
        End Set
        Get
            Return _DomainGCs
        End Get
    End Property

    ''' <summary>
    ''' Preferred domain controllers for GetAllDCs; compared after lowercasing against the
    ''' lowercased host names from the forest, and ignored when none of them lies in the requested
    ''' domain.
    ''' </summary>
    Public Property DomainDCs As String()
        Set(value As String())
            _DomainDCs = value
        End Set
        Get
            Return _DomainDCs
        End Get
    End Property

    ''' <summary>
    ''' Set True only when UpdateCurrentGC makes a fresh GC selection, either the untested local
    ''' machine or a remote server that answered; cleared by Reset and whenever a selection attempt
    ''' finds no candidate or none responds.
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

    Public ReadOnly Property RootDomainNamingContext As String
        Get
            Return _RootDomainNamingContext
        End Get
    End Property

    ''' <summary>
    ''' Returns the live internal list; because loading assigns a new list to the field, a reference
    ''' kept by a caller stops reflecting later loads.
    ''' </summary>
    Public ReadOnly Property DomainDnsNames As List(Of String)
        Get
            Return _DomainDnsNames
        End Get
    End Property

    ''' <summary>
    ''' Returns the live internal list, so changes a caller makes alter the translation lookups; it
    ''' has to keep the same length and order as DomainDnsNames.
    ''' </summary>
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

    ''' <summary>
    ''' Only records settings and membership; no directory traffic happens here, so Load must be
    ''' called before the manager can be Online.
    ''' </summary>
    Public Sub New(settings As ProcessSettings)
        Call InitialiseLog()
        _log.AddHeader1("New DomainControllerManager")

        ' Settings are copied once; later changes go through the public setters and take effect on
        ' the next selection or search.
        Me.DomainControllerRefreshTime = settings.DomainControllerRefreshTime
        Me.DomainAccessTimeout = settings.DomainAccessTimeout
        Me.DomainGCs = settings.DomainGCs
        Me.DomainDCs = settings.DomainDCs

        ' An empty or missing computer DNS domain marks the machine as a workgroup member, after
        ' which the guarded directory methods throw through WorkgroupException.
        _ComputerDomainName = ActiveDirectoryTools.GetComputerDnsDomainName
        _log.AddText($"Computer Domain Name: {Me.ComputerDomainName}", True, ".ctor")
        _DomainMember = (String.IsNullOrEmpty(_ComputerDomainName) = False)
        _log.AddText($"Domain Member: {Me.DomainMember}", True, ".ctor")

        _log.AddText("New DomainControllerManager Complete", True, ".ctor")
        _log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Selects a global catalog, then fills the domain name, domain controller and UPN suffix
    ''' caches under the shared lock; the loaders read RootDomainNamingContext, which
    ''' UpdateCurrentGC sets, so the GC step has to come first. Errors while choosing the GC are
    ''' only logged and the loaders then run only if Online was set, while errors in the loading
    ''' steps propagate to the caller.
    ''' </summary>
    Public Sub Load()
        _log.AddHeader1("Load")
        If Me.DomainMember Then
            Try
                _log.AddText("Calling UpdateCurrentGC", True, "Load")
                Call UpdateCurrentGC()
            Catch ex As Exception
                _log.AddText($"Error: {ex}", True, "Load")
            End Try

            ' A second selection attempt runs only when the manager is still offline yet a GC name
            ' is recorded and that name is this machine's own FQDN; passing True drops the local
            ' machine from the candidates and discards a cached local selection.
            If Me.Online = False AndAlso String.IsNullOrEmpty(Me.CurrentGCName) = False Then
                Dim computerFQDN As String = ActiveDirectoryTools.GetComputerFQDN()
                _log.AddText($"computerFQDN: {computerFQDN}", True, "Load")
                _log.AddText($"CurrentGCName: {Me.CurrentGCName}", True, "Load")
                If Me.CurrentGCName = computerFQDN Then
                    _log.AddText("Local machine is the current GC.", True, "Load")
                    Try
                        _log.AddText("Calling UpdateCurrentGC avoiding use of local GC", True, "Load")
                        Call UpdateCurrentGC(True)
                    Catch ex As Exception
                        _log.AddText($"Error: {ex}", True, "Load")
                    End Try
                Else
                    _log.AddText("Local machine is NOT the current GC.", True, "Load")
                End If
            End If

            _log.AddText($"Using GC: {Me.CurrentGCName}", True, "Load")
            _log.AddText($"Online: {Me.Online}", True, "Load")
            If Me.Online = True Then
                SyncLock _lock
                    _log.AddText("SyncLock On", True, "Load")
                    _log.AddText("Calling LoadForestDomainNames", True, "Load")
                    ' Each of these three loaders may call Reset on a COMException, and Reset runs
                    ' Load again from inside this lock; the re-entrant monitor lets that nested
                    ' Load take it once more.
                    Call LoadForestDomainNames()
                    _log.AddText("Calling LoadForestDomainControllerNames", True, "Load")
                    Call LoadForestDomainControllerNames()
                    _log.AddText("Calling LoadForestUpnSuffixes", True, "Load")
                    Call LoadForestUpnSuffixes()
                End SyncLock
                _log.AddText("SyncLock Off", True, "Load")
            End If
        Else
            ' On a workgroup machine Load does nothing except keep Online False.
            _Online = False
        End If

        _log.AddText("Load Complete", True, "Load")
        _log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' A non-empty value set before the next online UpdateCurrentGC stops that method from
    ''' searching the forest for the primary domain.
    ''' </summary>
    Public Sub SetPrimaryDomainName(domainName As String)
        _PrimaryDomainName = domainName
    End Sub

    ''' <summary>
    ''' Discards every cached server choice and the caches derived from them, then runs Load again.
    ''' Domain name lists and UPN suffixes are replaced by Load when it reaches Online, while the
    ''' root naming context, root and primary domain names and configuration GUID are kept, since
    ''' their loaders only fill them while empty.
    ''' </summary>
    Public Sub Reset()
        _log.AddHeader2("Reset")
        ' Ends the retry chain: a loader that hits a COMException during Reset's own Load calls
        ' Reset again, and this throw passes out through the nested Load and Reset's Finally back
        ' to the original caller instead of recursing.
        If _resetInProgress Then Throw New ActiveDirectoryOperationException("Active Directory could not be reached after a reset.")

        ' Emptying the list forces LoadTargetGlobalCatalogServerNames to rebuild it on the next
        ' call even though its 24-hour timer has not run out.
        _targetGlobalCatalogNames.Clear()

        _CurrentGCName = String.Empty
        ' Date.MinValue makes the next UpdateCurrentGC treat the selection as expired.
        _lastUsedGC = Date.MinValue
        ' The entry is disposed but the field is left set; the expiry branch of UpdateCurrentGC,
        ' forced by the Date.MinValue above, sets it to Nothing before a new one is built, so the
        ' disposed entry is not handed to searchers.
        If _globalCatalogDirectoryEntry IsNot Nothing Then _globalCatalogDirectoryEntry.Dispose()
        _log.AddText("Global Gatalog items cleared", True, "Reset")

        ' Each cached DC's directory entry is disposed before the dictionary is cleared, since
        ' GetDCdirectoryEntry created them and the cache owns them.
        For Each Item In _currentDomainControllers
            If Item.Value.directoryEntry IsNot Nothing Then
                Item.Value.directoryEntry.Dispose()
            End If
        Next
        _currentDomainControllers?.Clear()
        _computerDomainsCache?.Clear()
        _forestDomainControllerNames?.Clear()
        _log.AddText("Domain Controller items cleared", True, "Reset")

        _Online = False
        _log.AddText("Online = False", True, "Reset")

        _log.AddText("Calling Load()", True, "Reset")
        ' Set just before Load and cleared in Finally so the flag is reset even when Load throws,
        ' letting a later Reset run.
        _resetInProgress = True
        Try
            Call Me.Load()
        Finally
            _resetInProgress = False
        End Try

        _log.AddText("Domain Controller Manager Reset Complete", True, "Reset")
        _log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Refreshes the candidate GC list when it is older than _targetGlobalCatalogRefreshTime (24
    ''' hours) or empty. An expired list is cleared and replaced; an empty one is simply filled.
    ''' Discovery errors are logged and leave the list empty, and although the timestamp is still
    ''' updated, the empty list makes the next call rebuild it.
    ''' </summary>
    Private Sub LoadTargetGlobalCatalogServerNames()
        Dim listExpired As Boolean

        _log.AddHeader2("LoadTargetGlobalCatalogServerNames")

        _log.AddText($"_lastTargetGlobalCatalogRefresh: {_lastTargetGlobalCatalogRefresh.ToLongDateString} {_lastTargetGlobalCatalogRefresh.ToLongTimeString}", True, "LoadTargetGlobalCatalogServerNames")
        If Date.Now - _lastTargetGlobalCatalogRefresh >= _targetGlobalCatalogRefreshTime Then
            _log.AddText("TargetGlobalCatalogNames list has expired. listExpired = True.", True, "LoadTargetGlobalCatalogServerNames")
            listExpired = True
        End If

        _log.AddText($"_targetGlobalCatalogNames.Count: {_targetGlobalCatalogNames.Count}", True, "LoadTargetGlobalCatalogServerNames")
        If listExpired OrElse _targetGlobalCatalogNames.Count = 0 Then
            Dim mycol As GlobalCatalogCollection
            Dim newList As New List(Of String)
            _log.AddText($"DomainGCs is nothing: {_DomainGCs Is Nothing}", True, "LoadTargetGlobalCatalogServerNames")

            ' Without configured DomainGCs, every discoverable global catalog in the current
            ' forest is listed; the shared lock serialises this forest query with the other
            ' directory loads.
            If _DomainGCs Is Nothing Then
                SyncLock _lock
                    _log.AddText("SyncLock On", True, "LoadTargetGlobalCatalogServerNames")
                    Try
                        _log.AddText("Calling FindAllDiscoverableGlobalCatalogs()", True, "LoadTargetGlobalCatalogServerNames")
                        mycol = Forest.GetCurrentForest.FindAllDiscoverableGlobalCatalogs
                        _log.AddText($"GC's found: {mycol.Count}", True, "LoadTargetGlobalCatalogServerNames")
                        For Each gc As GlobalCatalog In mycol
                            newList.Add(gc.Name.ToLower)
                        Next
                    Catch ex As Exception
                        _log.AddText($"Error in FindAllDiscoverableGlobalCatalogs: {ex}", True, "LoadTargetGlobalCatalogServerNames")
                    End Try
                End SyncLock
                _log.AddText("SyncLock Off", True, "LoadTargetGlobalCatalogServerNames")
            Else
                _log.AddText($"Adding {_DomainGCs.Count} GC's to the target list.", True, "LoadTargetGlobalCatalogServerNames")
                ' Configured names are added unchanged, keeping their case, whereas discovered
                ' names are lowercased; UpdateCurrentGC compares either kind with the local FQDN
                ' as plain strings.
                newList.AddRange(_DomainGCs)
            End If

            If listExpired Then
                _log.AddText("Clearing the expired contents from _targetGlobalCatalogNames.", True, "LoadTargetGlobalCatalogServerNames")
                _targetGlobalCatalogNames.Clear()
            End If
            _targetGlobalCatalogNames.AddRange(newList)

            _lastTargetGlobalCatalogRefresh = Date.Now
        End If
        _log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Makes sure a global catalog is selected and, when Online, that RootDomainNamingContext,
    ''' RootDomainName, the cached GC directory entry and PrimaryDomainName are filled. A selection
    ''' older than DomainControllerRefreshTime, or a local selection when avoidLocalGC is set, is
    ''' discarded first; an existing valid selection is reused without contacting the server. Every
    ''' GC searcher and configuration entry goes through this method, so searches pick a new GC
    ''' lazily.
    ''' </summary>
    Private Sub UpdateCurrentGC(Optional avoidLocalGC As Boolean = False)
        _log.AddHeader2("UpdateCurrentGC")
        _log.AddText($"avoidLocalGC: {avoidLocalGC}", True, "UpdateCurrentGC")
        Dim potentialGCList As New List(Of String)
        Dim computerFQDN As String = ActiveDirectoryTools.GetComputerFQDN()
        _log.AddText($"computerFQDN: {computerFQDN}", True, "UpdateCurrentGC")


        If Me.DomainMember = False Then
            Call WorkgroupException()
        End If

        If String.IsNullOrEmpty(Me.CurrentGCName) Then
            _log.AddText("Last Used GC: None", True, "UpdateCurrentGC")
        Else
            _log.AddText($"Last Used GC: {Me.CurrentGCName} refreshed at {_lastUsedGC.ToShortDateString} {_lastUsedGC.ToLongTimeString}", True, "UpdateCurrentGC")
        End If

        ' Example: with a refresh time of eight hours and a GC chosen at 09:00, a call at 16:59
        ' keeps it and a call at 17:00 drops both the name and the cached entry, so the race below
        ' runs again.
        If Date.Now - _lastUsedGC >= Me.DomainControllerRefreshTime OrElse (avoidLocalGC AndAlso Me.CurrentGCName = computerFQDN) Then
            If _globalCatalogDirectoryEntry IsNot Nothing Then
                _log.AddText("Removing Global Catalog DirectoryEntry from the cache.", True, "UpdateCurrentGC")
                _globalCatalogDirectoryEntry.Dispose()
                _globalCatalogDirectoryEntry = Nothing
            End If
            If String.IsNullOrEmpty(Me.CurrentGCName) = False Then
                _log.AddText($"Removing Global Catalog name {Me.CurrentGCName} from the cache.", True, "UpdateCurrentGC")
                _CurrentGCName = String.Empty
            End If
        End If
        _log.AddText($"GlobalCatalogDirectoryEntry is Nothing: {_globalCatalogDirectoryEntry Is Nothing}", True, "UpdateCurrentGC")
        _log.AddText($"CurrentGCName: {Me.CurrentGCName}", True, "UpdateCurrentGC")

        _log.AddText("Loading list of possible Global Catalog Servers", True, "UpdateCurrentGC")
        Call LoadTargetGlobalCatalogServerNames()
        _log.AddText($"Targeting Global Catalog count: {_targetGlobalCatalogNames.Count}", True, "UpdateCurrentGC")
        potentialGCList.AddRange(_targetGlobalCatalogNames)
        ' Only the candidate copy loses the local machine, not _targetGlobalCatalogNames, so a
        ' later call without avoidLocalGC can still choose it.
        If avoidLocalGC AndAlso potentialGCList.Contains(computerFQDN) Then
            _log.AddText("Avoiding local GC.", True, "UpdateCurrentGC")
            potentialGCList.Remove(computerFQDN)
        End If

        ' A cached name skips all selection below; Online then keeps whatever value it already
        ' had.
        If String.IsNullOrEmpty(Me.CurrentGCName) Then
            _log.AddText($"Test Global Catalog count: {potentialGCList.Count}", True, "UpdateCurrentGC")
            If potentialGCList.Count = 0 Then
                _log.AddText("No Global Catalog servers were found or specified.", True, "UpdateCurrentGC")

                System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexCore, "No Global Catalog servers were found or specified.", EventLogEntryType.Warning, 2541)
                _CurrentGCName = String.Empty
                _Online = False
                _log.AddText("Online: False. No Global Catalog servers were found.", True, "UpdateCurrentGC")
            Else
                ' The local machine, when listed, is taken without a connection test; only remote
                ' candidates go through the race.
                If potentialGCList.Contains(computerFQDN) Then
                    _log.AddText("Using local computer as a Global Catalog.", True, "UpdateCurrentGC")
                    _CurrentGCName = computerFQDN
                Else
                    _log.AddText("Calling GetFirstValidGlobalCatalogAsync", True, "UpdateCurrentGC")
                    ' Blocks the calling thread until the race ends; the race awaits with
                    ' ConfigureAwait(False) and runs the binds on the thread pool, so it does not
                    ' need this thread to finish. The result is the first server to answer, not
                    ' the first in the list.
                    Dim t As Task(Of String) = Me.GetFirstValidGlobalCatalogAsync(potentialGCList)
                    _CurrentGCName = t.GetAwaiter().GetResult()
                End If

                ' An empty result here means no candidate returned its rootDSE dnsHostName,
                ' because each test turns every failure into Nothing.
                If String.IsNullOrEmpty(Me.CurrentGCName) Then
                    _log.AddText("No Global Catalog server could be contacted.", True, "UpdateCurrentGC")
                    System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexCore, "No Global Catalog server could be contacted.", EventLogEntryType.Warning, 2542)
                    _Online = False
                    _log.AddText("Online: False", True, "UpdateCurrentGC")
                    _log.AddText("No Global Catalog server could be contacted.", True, "UpdateCurrentGC")
                Else
                    _log.AddText($"Best GC found to be: {Me.CurrentGCName}", True, "UpdateCurrentGC")
                    ' This timestamp is the reference point for the expiry test above; it is set
                    ' only on a fresh remote or local selection.
                    _lastUsedGC = Date.Now
                    System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexCore, $"Using Global Catalog server {Me.CurrentGCName} since {_lastUsedGC.ToShortDateString} {_lastUsedGC.ToLongTimeString}", EventLogEntryType.Information, 1544)
                    _Online = True
                    _log.AddText("Online: True", True, "UpdateCurrentGC")
                    _log.AddText($"Using Global Catalog server {Me.CurrentGCName} since {_lastUsedGC.ToShortDateString} {_lastUsedGC.ToLongTimeString}", True, "UpdateCurrentGC")
                End If
            End If
        Else
            _log.AddText($"Using existing Global Catalog from the cache: {Me.CurrentGCName}", True, "UpdateCurrentGC")
        End If

        If Me.Online Then
            _log.AddText($"RootDomainNamingContext: {Me.RootDomainNamingContext}", True, "UpdateCurrentGC")
            _log.AddText($"RootDomainName: {Me.RootDomainName}", True, "UpdateCurrentGC")
            ' Filled only while empty, so later GC changes and Reset keep the first values read;
            ' the naming context comes from rootDSE on the selected GC and RootDomainName is
            ' derived from it by ActiveDirectoryTools.GetDNSdomainFromLDAPpath.
            If String.IsNullOrEmpty(Me.RootDomainNamingContext) OrElse String.IsNullOrEmpty(Me.RootDomainName) Then
                Dim rootDSEpath As String = $"GC://{Me.CurrentGCName}/rootDSE"
                _log.AddText($"Updating RootDomainNamingContext and RootDomainName to {rootDSEpath}", True, "UpdateCurrentGC")
                Using rootDSE As New DirectoryEntry(rootDSEpath, Nothing, Nothing, AuthenticationTypes.ServerBind)
                    _RootDomainNamingContext = rootDSE.Properties("rootDomainNamingContext").Value.ToString
                    _log.AddText($"RootDomainNamingContext: {Me.RootDomainNamingContext}", True, "UpdateCurrentGC")
                    _RootDomainName = ActiveDirectoryTools.GetDNSdomainFromLDAPpath(Me.RootDomainNamingContext)
                    _log.AddText($"RootDomainName: {Me.RootDomainName}", True, "UpdateCurrentGC")
                End Using
            End If

            ' Built once per selection and reused by every GetGlobalCatalogSearcher call until the
            ' selection expires or Reset runs; searchers share this entry, so callers must not
            ' dispose their searcher's SearchRoot.
            If _globalCatalogDirectoryEntry Is Nothing Then
                _log.AddText("Creating new DirectoryEntry", True, "UpdateCurrentGC")
                _globalCatalogDirectoryEntry = New DirectoryEntry($"GC://{Me.CurrentGCName}", Nothing, Nothing, AuthenticationTypes.ServerBind)
            End If

            _log.AddText($"PrimaryDomainName: {Me.PrimaryDomainName}", True, "UpdateCurrentGC")
            ' The primary domain is taken from the path of the first service connection point
            ' carrying the given keyword anywhere the GC root reaches; when none exists
            ' PrimaryDomainName stays empty and the search is repeated on every later online call.
            If String.IsNullOrEmpty(Me.PrimaryDomainName) Then
                Using mySearcher As New DirectorySearcher(_globalCatalogDirectoryEntry)
                    If Me.DomainAccessTimeout.TotalSeconds > 0 Then
                        mySearcher.ClientTimeout = Me.DomainAccessTimeout
                        _log.AddText($"ClientTimeout: {Me.DomainAccessTimeout.TotalSeconds} seconds", True, "UpdateCurrentGC")
                    Else
                        _log.AddText($"ClientTimeout: Disabled", True, "UpdateCurrentGC")
                    End If

                    mySearcher.Filter = $"(&(objectClass=serviceConnectionPoint)(keywords={"786549e0-3c93-45c7-9496-ea2e5c0616a3"}))"
                    _log.AddText($"Searcher Filter: {mySearcher.Filter}", True, "UpdateCurrentGC")

                    _log.AddText("Searching for serviceConnectionPoint", True, "UpdateCurrentGC")
                    Dim screp As SearchResult = mySearcher.FindOne
                    _log.AddText("Search complete", True, "UpdateCurrentGC")
                    If screp IsNot Nothing Then
                        _log.AddText($"Found Global Settings in Forest: {screp.Path}", True, "UpdateCurrentGC")
                        _PrimaryDomainName = ActiveDirectoryTools.GetDNSdomainFromLDAPpath(screp.Path)
                    End If
                    _log.AddText($"PrimaryDomainName: {Me.PrimaryDomainName}", True, "UpdateCurrentGC")
                End Using
            End If
        End If
        _log.AddText($"Updated CurrentGCName: {Me.CurrentGCName}", True, "UpdateCurrentGC")
        _log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Lists domain controller host names from the cache filled by Load, limited to one domain when
    ''' domain is given. With usePreferred, only entries also named in DomainDCs are returned,
    ''' unless none match, in which case every DC of the domain is. Example: forest DCs dc1.a.com,
    ''' dc2.a.com and dc3.b.com, DomainDCs {"DC2.A.COM"}, domain "a.com": the result is {dc2.a.com};
    ''' with DomainDCs {"dc9.a.com"} it falls back to {dc1.a.com, dc2.a.com}.
    ''' </summary>
    Public Function GetAllDCs(usePreferred As Boolean, Optional domain As String = "") As List(Of String)
        _log.AddHeader1("GetAllDCs")
        _log.AddText("Received Values          usePreferred: " & usePreferred, True, "GetAllDCs")
        _log.AddText("                               domain: " & domain, True, "GetAllDCs")

        If Me.DomainMember = False Then
            Call WorkgroupException()
        End If

        Dim dnsDomainName As String = String.Empty
        If String.IsNullOrEmpty(domain) = False Then
            ' A dotted name is taken as a DNS domain and lowercased to match the cached tuples; a
            ' name without a dot is translated through the NetBIOS list.
            dnsDomainName = If(domain.Contains("."), domain.ToLower, GetDnsDomainNameFromNetBios(domain))
        End If
        _log.AddText($"Using DNS Domain Name: {If(String.IsNullOrEmpty(dnsDomainName), "Not Specified", dnsDomainName)}", True, "GetAllDCs")

        Dim retList As New List(Of String)
        Dim fullList As New List(Of String)
        For Each myItem In _forestDomainControllerNames
            If String.IsNullOrEmpty(dnsDomainName) OrElse myItem.Item1 = dnsDomainName Then
                fullList.Add(myItem.Item2)
                _log.AddText($"Added all DC: {myItem.Item2}", True, "GetAllDCs")
                If usePreferred AndAlso Me.DomainDCs IsNot Nothing Then
                    For Each prefDC In Me.DomainDCs
                        If myItem.Item2 = prefDC.ToLower Then
                            retList.Add(myItem.Item2)
                            _log.AddText($"Added preferred DC: {myItem.Item2}", True, "GetAllDCs")
                        End If
                    Next
                End If
            End If
        Next

        ' With usePreferred False this branch is always taken for a non-empty domain, since
        ' retList is filled only by preferred matches, so the full list is returned.
        If retList.Count = 0 AndAlso fullList.Count > 0 Then
            retList = fullList
            _log.AddText("Added all DCs", True, "GetAllDCs")
        End If

        _log.AddText($"Returning {retList.Count} DCs", True, "GetAllDCs")
        _log.AddLineBlank()
        Return retList
    End Function

    ''' <summary>
    ''' Returns a new list each call, DNS names followed by NetBIOS names, so callers may change it
    ''' freely; it is empty until Load has run online.
    ''' </summary>
    Public Function GetAllDomainNamesInForest() As List(Of String)
        _log.AddHeader1("GetAllDomainNamesInForest")

        Dim domainNames As New List(Of String)
        domainNames.AddRange(DomainDnsNames)
        domainNames.AddRange(DomainNetBiosNames)

        _log.AddLineBlank()
        Return domainNames
    End Function

    ''' <summary>
    ''' Matches either form of a domain name, ignoring case, e.g. "corp" matches when the NetBIOS
    ''' list holds "CORP".
    ''' </summary>
    Public Function IsAdDomain(domainName As String) As Boolean
        _log.AddHeader1("IsAdDomain")
        _log.AddText("Received Values            domainName: " & domainName, True, "IsAdDomain")

        Dim domainNamesIgnoreCase As IEnumerable(Of String) = GetAllDomainNamesInForest()
        If domainNamesIgnoreCase.Contains(domainName, StringComparer.OrdinalIgnoreCase) Then
            _log.AddText($"Domain name {domainName} found: Returning True", True, "IsAdDomain")
            Return True
        End If

        _log.AddText($"Domain name {domainName} NOT found: Returning False", True, "IsAdDomain")
        Return False
    End Function

    ''' <summary>
    ''' Checks only the forest UPN suffixes, not the domain names themselves, ignoring case.
    ''' </summary>
    Public Function IsUpnSuffix(domainName As String) As Boolean
        _log.AddHeader1("IsUpnSuffix")
        _log.AddText("Received Values            domainName: " & domainName, True, "IsUpnSuffix")

        If Me.ForestUpnSuffixes.Contains(domainName, StringComparer.OrdinalIgnoreCase) Then
            _log.AddText($"UPN suffix {domainName} found: Returning True", True, "IsUpnSuffix")
            Return True
        End If

        _log.AddText($"UPN suffix {domainName} NOT found: Returning False", True, "IsUpnSuffix")
        Return False
    End Function

    Public Function IsDomainBasedUpn(upn As String) As Boolean
        _log.AddHeader1("IsDomainBasedUpn")
        _log.AddText("Received Values                   upn: " & upn, True, "IsDomainBasedUpn")

        If String.IsNullOrEmpty(upn) OrElse upn.Contains("@") = False Then
            _log.AddText($"Invalid or blank UPN: Returning False", True, "IsDomainBasedUpn")
            Return False
        End If

        ' Takes the text between the first and second "@", so "a@b@c" is tested as "b"; the check
        ' above guarantees at least one "@", so index 1 exists.
        Dim domainFromUpn As String = upn.Split("@"c)(1)

        If Me.ForestUpnSuffixes.Contains(domainFromUpn, StringComparer.OrdinalIgnoreCase) Then
            _log.AddText($"UPN suffix {domainFromUpn} matches a forest UPN suffix: Returning True", True, "IsDomainBasedUpn")
            Return True
        Else
            Dim domainNames As IEnumerable(Of String) = Me.GetAllDomainNamesInForest()
            If domainNames.Contains(domainFromUpn, StringComparer.OrdinalIgnoreCase) Then
                _log.AddText($"UPN suffix {domainFromUpn} matches a domain name: Returning True", True, "IsDomainBasedUpn")
                Return True
            End If
        End If

        _log.AddText($"UPN suffix {domainFromUpn} does NOT match a domain name: Returning False", True, "IsDomainBasedUpn")
        Return False
    End Function

    ''' <summary>
    ''' Replaces ForestUpnSuffixes from the partitions container under the shared retry rule: a
    ''' COMException triggers one Reset and a second attempt, any other first failure is written to
    ''' the event log and rethrown as ActiveDirectoryOperationException, and any second failure is
    ''' rethrown the same way. The DC name, agent detail and domain name loaders repeat this
    ''' pattern.
    ''' </summary>
    Private Sub LoadForestUpnSuffixes()
        _log.AddHeader2("LoadForestUpnSuffixes")

        If Me.DomainMember = False Then
            Call WorkgroupException()
        End If

        Dim retry As Boolean
        Try
            _log.AddText("Calling LoadForestUpnSuffixesUnhandled", True, "LoadForestUpnSuffixes")
            _ForestUpnSuffixes = GetForestUpnSuffixesUnhandled()
        Catch ex As COMException
            _log.AddText($"COMException Error: {ex}", True, "LoadForestUpnSuffixes")
            retry = True
        Catch ex As Exception
            EventLog.WriteEntry(EventLogs.FenrirexAD, $"Unable to retrieve UPN suffixes from Active Directory: {ex.Message}", EventLogEntryType.Error, 3538)

            _log.AddText($"Unable to retrieve UPN suffixes from Active Directory: {ex}", True, "LoadForestUpnSuffixes")
            _log.AddText("Throwing ActiveDirectoryOperationException", True, "LoadForestUpnSuffixes")
            Throw New ActiveDirectoryOperationException($"Unable to retrieve UPN suffixes from Active Directory: {ex.Message}", ex)
        End Try

        _log.AddText($"retry: {retry}", True, "LoadForestUpnSuffixes")
        If retry Then
            _log.AddText("Calling ResetCurrentServerNames", True, "LoadForestUpnSuffixes")
            ' Reset runs a full Load, which already reloads the UPN suffixes when it reaches
            ' Online, and the call below reads them once more. Reset sits outside any Try, so its
            ' own exceptions leave this method unwrapped.
            Me.Reset()
            _log.AddText("Current server names have been reset", True, "LoadForestUpnSuffixes")

            Try
                _log.AddText("Calling LoadForestUpnSuffixesUnhandled attempt #2", True, "LoadForestUpnSuffixes")
                _ForestUpnSuffixes = GetForestUpnSuffixesUnhandled()
            Catch ex As Exception
                _log.AddText($"Error: {ex}", True, "LoadForestUpnSuffixes")

                Throw New ActiveDirectoryOperationException($"Unable to retrieve UPN suffixes from Active Directory after two attempts: {ex.Message}", ex)
            End Try
        End If

        _log.AddText(If(_ForestUpnSuffixes Is Nothing, "ForestUpnSuffixes: Nothing", $"ForestUpnSuffixes count: {_ForestUpnSuffixes.Count}"), True, "LoadForestUpnSuffixes")

        _log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Reads the multi-valued uPNSuffixes attribute of CN=Partitions; the entry is disposed after
    ''' reading, and an attribute with no values yields an empty list.
    ''' </summary>
    Private Function GetForestUpnSuffixesUnhandled() As List(Of String)
        _log.AddHeader2("GetForestUpnSuffixesUnhandled")

        Dim mylist As New List(Of String)
        Dim itemcount As Integer = 1

        _log.AddText("Calling GetConfigurationPartitionDirectoryEntry", True, "GetForestUpnSuffixesUnhandled")
        Using entry As DirectoryEntry = GetConfigurationPartitionDirectoryEntry()
            For Each upnSuffix As String In entry.Properties("uPNSuffixes")
                _log.AddText($"Found UPN Suffix {itemcount}: {upnSuffix}", True, "GetForestUpnSuffixesUnhandled")
                mylist.Add(upnSuffix)
                itemcount += 1
            Next
        End Using

        _log.AddText("Returning Forest UPN suffixes", True, "GetForestUpnSuffixesUnhandled")
        _log.AddLineBlank()
        Return mylist
    End Function

    ''' <summary>
    ''' Returns a map from DC FQDN to agent version for every agent registration found in the
    ''' forest, with the same COMException-then-Reset retry as the loaders; while offline the map is
    ''' empty.
    ''' </summary>
    Public Function GetDomainControllerAgentDetails() As Dictionary(Of String, String)
        _log.AddHeader2("LoadDomainControllerAgentDetails")

        If Me.DomainMember = False Then
            Call WorkgroupException()
        End If

        Dim retry As Boolean
        Dim agentDetails As New Dictionary(Of String, String)
        Try
            _log.AddText("Calling GetDomainControllerAgentDetailsUnhandled", True, "GetDomainControllerAgentDetails")
            agentDetails = GetDomainControllerAgentDetailsUnhandled()
        Catch ex As COMException
            _log.AddText($"COMException Error: {ex}", True, "GetDomainControllerAgentDetails")
            retry = True
        Catch ex As Exception
            EventLog.WriteEntry(EventLogs.FenrirexAD, $"Unable to retrieve Domain Controller Agent information from Active Directory: {ex.Message}", EventLogEntryType.Error, 3831)

            _log.AddText($"Unable to retrieve Domain Controller Agent information from Active Directory: {ex}", True, "GetDomainControllerAgentDetails")
            _log.AddText("Throwing ActiveDirectoryOperationException", True, "GetDomainControllerAgentDetails")
            Throw New ActiveDirectoryOperationException($"Unable to retrieve Domain Controller Agent information from Active Directory: {ex.Message}", ex)
        End Try

        _log.AddText($"retry: {retry}", True, "GetDomainControllerAgentDetails")
        If retry Then
            _log.AddText("Calling Reset", True, "GetDomainControllerAgentDetails")
            Me.Reset()
            _log.AddText("Current server names have been reset", True, "GetDomainControllerAgentDetails")

            Try
                _log.AddText("Calling GetDomainControllerAgentDetailsUnhandled attempt #2", True, "GetDomainControllerAgentDetails")
                agentDetails = GetDomainControllerAgentDetailsUnhandled()
            Catch ex As Exception
                _log.AddText($"Error: {ex}", True, "GetDomainControllerAgentDetails")

                Throw New ActiveDirectoryOperationException($"Unable to retrieve Domain Controller Agent information from Active Directory after two attempts: {ex.Message}", ex)
            End Try
        End If

        _log.AddText("Returning agentDetails", True, "GetDomainControllerAgentDetails")
        _log.AddLineBlank()
        Return agentDetails
    End Function

    ''' <summary>
    ''' Fills _forestDomainControllerNames, which GetAllDCs and so GetDCname read; offline, the
    ''' search step returns an empty list, so the field becomes an empty list rather than staying
    ''' Nothing.
    ''' </summary>
    Private Sub LoadForestDomainControllerNames()
        _log.AddHeader2("LoadForestDomainControllerNames")

        If Me.DomainMember = False Then
            Call WorkgroupException()
        End If

        Dim retry As Boolean
        Try
            _log.AddText("Calling GetForestDomainControllerNamesUnhandled", True, "LoadForestDomainControllerNames")
            _forestDomainControllerNames = GetForestDomainControllerNamesUnhandled()
        Catch ex As COMException
            _log.AddText($"COMException Error: {ex}", True, "LoadForestDomainControllerNames")
            retry = True
        Catch ex As Exception
            EventLog.WriteEntry(EventLogs.FenrirexAD, $"Unable to retrieve Forest Domain Controller information from Active Directory: {ex.Message}", EventLogEntryType.Error, 3805)

            _log.AddText($"Unable to retrieve Forest Domain Controller information from Active Directory: {ex}", True, "LoadForestDomainControllerNames")
            _log.AddText("Throwing ActiveDirectoryOperationException", True, "LoadForestDomainControllerNames")
            Throw New ActiveDirectoryOperationException($"Unable to retrieve Forest Domain Controller information from Active Directory: {ex.Message}", ex)
        End Try

        _log.AddText($"retry: {retry}", True, "LoadForestDomainControllerNames")
        If retry Then
            _log.AddText("Calling Reset", True, "LoadForestDomainControllerNames")
            Me.Reset()
            _log.AddText("Current server names have been reset", True, "LoadForestDomainControllerNames")

            Try
                _log.AddText("Calling GetForestDomainControllerNamesUnhandled attempt #2", True, "LoadForestDomainControllerNames")
                _forestDomainControllerNames = GetForestDomainControllerNamesUnhandled()
            Catch ex As Exception
                _log.AddText($"Error: {ex}", True, "LoadForestDomainControllerNames")

                Throw New ActiveDirectoryOperationException($"Unable to retrieve Forest Domain Controller information from Active Directory after two attempts: {ex.Message}", ex)
            End Try
        End If

        _log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Fills both domain name lists: DNS names under the retry rule, then NetBIOS names by looking
    ''' up each DNS root among crossRef objects in the partitions container. The NetBIOS pass is
    ''' outside the retry, so its failures propagate as thrown.
    ''' </summary>
    Private Sub LoadForestDomainNames()
        _log.AddHeader2("LoadForestDomainNames")

        If Me.DomainMember = False Then
            Call WorkgroupException()
        End If

        Dim retry As Boolean
        Try
            _log.AddText("Calling GetDnsDomainNamesUnhandled", True, "LoadForestDomainNames")
            ' _DomainDnsNames is replaced by a new list here, while _DomainNetBiosNames is
            ' cleared and refilled in the loop below.
            _DomainDnsNames = GetDnsDomainNamesUnhandled()

        Catch ex As COMException
            _log.AddText($"COMException Error: {ex}", True, "LoadForestDomainNames")
            retry = True
        Catch ex As Exception
            EventLog.WriteEntry(EventLogs.FenrirexAD, $"Unable to retrieve domain information from Active Directory: {ex.Message}", EventLogEntryType.Error, 3800)

            _log.AddText($"Unable to retrieve domain information from Active Directory: {ex}", True, "LoadForestDomainNames")
            _log.AddText($"Throwing ActiveDirectoryOperationException", True, "LoadForestDomainNames")
            Throw New ActiveDirectoryOperationException($"Unable to retrieve domain information from Active Directory: {ex.Message}", ex)
        End Try

        _log.AddText($"retry: {retry}", True, "LoadForestDomainNames")
        If retry Then
            _log.AddText("Calling Reset", True, "LoadForestDomainNames")
            Me.Reset()
            _log.AddText("Current server names have been reset", True, "LoadForestDomainNames")

            Try
                _log.AddText("Calling GetDnsDomainNamesUnhandled attempt #2", True, "LoadForestDomainNames")
                _DomainDnsNames = GetDnsDomainNamesUnhandled()
            Catch ex As Exception
                _log.AddText($"Error: {ex}", True, "LoadForestDomainNames")

                Throw New ActiveDirectoryOperationException($"Unable to retrieve domain information from Active Directory after two attempts: {ex.Message}", ex)
            End Try
        End If

        ' The searcher is disposed by Using, and its Disposed handler disposes the partitions
        ' entry it was built on.
        _log.AddText("Calling GetRootPartitionSearcher", True, "LoadForestDomainNames")
        Using mySearcher As DirectorySearcher = GetConfigurationPartitionSearcher()
            mySearcher.SearchScope = SearchScope.Subtree
            mySearcher.PropertiesToLoad.Add("nETBIOSName")

            _DomainNetBiosNames.Clear()
            For Each myDnsRootDomainName In DomainDnsNames
                mySearcher.Filter = $"(&(objectcategory=Crossref)(dnsRoot={myDnsRootDomainName})(nETBIOSName=*))"
                _log.AddText($"Filter: {mySearcher.Filter}", True, "LoadForestDomainNames")
                Dim myResult As SearchResult = mySearcher.FindOne

                ' When a domain has no crossRef with a NetBIOS name, its DNS name is stored in the
                ' NetBIOS slot so the two lists stay aligned by index; GetNetBiosDomainNameFromDns
                ' then returns that DNS name unchanged.
                If myResult Is Nothing Then
                    _log.AddText("Result is nothing", True, "LoadForestDomainNames")
                    _DomainNetBiosNames.Add(myDnsRootDomainName)
                Else
                    ' NetBIOS names are stored uppercased, matching the ToUpper applied by
                    ' GetDnsDomainNameFromNetBios before its IndexOf.
                    Dim myNetBiosDomainName As String = myResult.Properties("netbiosname").Item(0).ToString.ToUpper
                    _log.AddText($"netbiosname: {myNetBiosDomainName}", True, "LoadForestDomainNames")
                    _DomainNetBiosNames.Add(myNetBiosDomainName)
                End If
            Next
        End Using

        _log.AddText(If(DomainDnsNames Is Nothing, "DomainNamesDns: Nothing", $"DomainNamesDns count: {DomainDnsNames.Count}"), True, "LoadForestDomainNames")
        _log.AddText(If(DomainNetBiosNames Is Nothing, "DomainNamesNetBios: Nothing", $"DomainNamesNetBios count: {DomainNetBiosNames.Count}"), True, "LoadForestDomainNames")
        _log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Searches the forest through the global catalog for service connection points carrying the
    ''' agent keyword and turns each into a DC name and version. The shared lock is held across the
    ''' search, including the UpdateCurrentGC call inside GetGlobalCatalogSearcher.
    ''' </summary>
    Private Function GetDomainControllerAgentDetailsUnhandled() As Dictionary(Of String, String)
        _log.AddHeader2("GetDomainControllerAgentDetailsUnhandled")
        Dim agentDetails As New Dictionary(Of String, String)

        _log.AddText($"Online: {Me.Online}", True, "GetDomainControllerAgentDetailsUnhandled")
        If Me.Online Then
            SyncLock _lock
                Using mySearcher As DirectorySearcher = GetGlobalCatalogSearcher()
                    mySearcher.PropertiesToLoad.Add("distinguishedName")
                    mySearcher.PropertiesToLoad.Add("description")
                    mySearcher.SearchScope = SearchScope.Subtree
                    mySearcher.Filter = $"(&(objectClass=serviceConnectionPoint)(keywords={"0bc2c265-2506-4cd7-aac5-d22e821bab5f"}))"
                    _log.AddText($"Filter: {mySearcher.Filter}", True, "GetDomainControllerAgentDetailsUnhandled")
                    If _DomainAccessTimeout.TotalSeconds > 0 Then mySearcher.ClientTimeout = _DomainAccessTimeout

                    _log.AddText("Searching for Domain Controller Agents in the Forest", True, "GetDomainControllerAgentDetailsUnhandled")
                    Using searchresults As SearchResultCollection = mySearcher.FindAll()
                        _log.AddText($"SearchResults is nothing: {searchresults Is Nothing}", True, "GetDomainControllerAgentDetailsUnhandled")
                        If searchresults Is Nothing Then
                            _log.AddText("DC Agents found: none", True, "GetDomainControllerAgentDetailsUnhandled")

                            System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexCore, "No Domain Controller Agents could be found in the forest.", EventLogEntryType.Error, 3494)
                        Else
                            _log.AddText($"Number of Domain Controller Agents found: {searchresults.Count}", True, "GetDomainControllerAgentDetailsUnhandled")
                            For Each result As SearchResult In searchresults
                                ' Removing the "CN=FenrirexDCAgent," text leaves the DN of the
                                ' parent object, which ActiveDirectoryTools.GetFQDNFromDN turns
                                ' into the DC name; "/" is escaped as "\/" first.
                                Dim dcName As String = ActiveDirectoryTools.GetFQDNFromDN(result.Properties("distinguishedName").Item(0).ToString.Replace("/", "\/").Replace("CN=FenrirexDCAgent,", ""))

                                Dim version As String = result.Properties("description").Item(0).ToString
                                ' The version is the text after the first "=" up to any second
                                ' one, e.g. "Version=2.1.0" gives "2.1.0"; a description without
                                ' "=" is used whole.
                                If version.Contains("=") Then version = version.Split("="c)(1)

                                ' A DC with more than one registration keeps the last one the
                                ' search returns.
                                If agentDetails.ContainsKey(dcName) Then
                                    _log.AddText($"Removing existing entry for agent on DC {dcName}", True, "GetDomainControllerAgentDetailsUnhandled")
                                    agentDetails.Remove(dcName)
                                End If

                                agentDetails.Add(dcName, version)
                                _log.AddText($"Found Domain Controller Agent version {version} on DC {dcName}", True, "GetDomainControllerAgentDetailsUnhandled")
                            Next
                        End If
                    End Using
                End Using
            End SyncLock
        End If

        _log.AddText("Returning Domain Controller Agent Details", True, "GetDomainControllerAgentDetailsUnhandled")
        _log.AddLineBlank()
        Return agentDetails
    End Function

    ''' <summary>
    ''' Searches the global catalog for computer objects matching the filter below and records each
    ''' one's domain, taken from its result path, with its lowercased dnsHostName; offline it
    ''' returns an empty list.
    ''' </summary>
    Private Function GetForestDomainControllerNamesUnhandled() As List(Of Tuple(Of String, String))
        _log.AddHeader2("GetForestDomainControllerNamesUnhandled")
        Dim domainControllerNames As New List(Of Tuple(Of String, String))

        _log.AddText($"Online: {Me.Online}", True, "GetForestDomainControllerNamesUnhandled")
        If Me.Online Then
            SyncLock _lock
                Using mySearcher As DirectorySearcher = GetGlobalCatalogSearcher()
                    mySearcher.PropertiesToLoad.Add("dNSHostName")
                    mySearcher.SearchScope = SearchScope.Subtree
                    ' Only computers with the userAccountControl flag tested here are returned,
                    ' and the rest of the class treats every result as a domain controller.
                    mySearcher.Filter = "(&(objectCategory=computer)(objectClass=computer)(userAccountControl:1.2.840.113556.1.4.803:=8192))"
                    _log.AddText($"Filter: {mySearcher.Filter}", True, "GetForestDomainControllerNamesUnhandled")

                    If _DomainAccessTimeout.TotalSeconds > 0 Then mySearcher.ClientTimeout = _DomainAccessTimeout

                    _log.AddText("Searching for Domain Controllers in the Forest", True, "GetForestDomainControllerNamesUnhandled")
                    Using searchresults As SearchResultCollection = mySearcher.FindAll()
                        _log.AddText($"SearchResults is nothing: {searchresults Is Nothing}", True, "GetForestDomainControllerNamesUnhandled")
                        If searchresults Is Nothing Then
                            _log.AddText("DC's found: none", True, "GetForestDomainControllerNamesUnhandled")

                            System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexCore, "No Writable Domain Controllers could be found in the forest.", EventLogEntryType.Error, 3499)
                        Else
                            _log.AddText($"Number of Domain Controllers found: {searchresults.Count}", True, "GetForestDomainControllerNamesUnhandled")
                            For Each result As SearchResult In searchresults
                                Dim domainName As String = ActiveDirectoryTools.GetDNSdomainFromLDAPpath(result.Path)
                                ' Lowercasing here lets GetAllDCs compare these names with the
                                ' lowercased preferred names.
                                Dim dcName As String = result.Properties("dnsHostName").Item(0).ToString.ToLower
                                domainControllerNames.Add(Tuple.Create(domainName, dcName))
                                _log.AddText($"Found Domain Controller {dcName} in domain {domainName}", True, "GetForestDomainControllerNamesUnhandled")
                            Next
                        End If
                    End Using
                End Using
            End SyncLock
        End If

        _log.AddText("Returning Domain Controller Names", True, "GetForestDomainControllerNamesUnhandled")
        _log.AddLineBlank()
        Return domainControllerNames
    End Function

    ''' <summary>
    ''' Lists every domain in the forest as DNS names derived from the result paths of domainDNS
    ''' objects in the global catalog; PropertyNamesOnly avoids fetching attribute values, since
    ''' only the path is used.
    ''' </summary>
    Private Function GetDnsDomainNamesUnhandled() As List(Of String)
        _log.AddHeader2("GetDnsDomainNamesUnhandled")
        Dim dnsDomains As New List(Of String)

        _log.AddText($"Online: {Me.Online}", True, "GetDnsDomainNamesUnhandled")
        If Me.Online Then
            Dim dnsDomainName As String
            Using mySearcher As DirectorySearcher = GetGlobalCatalogSearcher()
                mySearcher.PropertyNamesOnly = True
                mySearcher.SearchScope = SearchScope.Subtree
                mySearcher.Filter = "(objectClass=domainDNS)"
                _log.AddText($"Filter: {mySearcher.Filter}", True, "GetDnsDomainNamesUnhandled")

                _log.AddText("Searching for Domains in the Forest", True, "GetDnsDomainNamesUnhandled")
                Using searchresults As SearchResultCollection = mySearcher.FindAll
                    _log.AddText($"Number of Domains found: {searchresults.Count}", True, "GetDnsDomainNamesUnhandled")
                    For Each result As SearchResult In searchresults
                        dnsDomainName = ActiveDirectoryTools.GetDNSdomainFromLDAPpath(result.Path)
                        dnsDomains.Add(dnsDomainName)
                        _log.AddText($"Domain found: {dnsDomainName}", True, "GetDnsDomainNamesUnhandled")
                    Next
                End Using
            End Using
        End If

        _log.AddText("Returning DNS domains", True, "GetDnsDomainNamesUnhandled")
        _log.AddLineBlank()
        Return dnsDomains
    End Function

    ''' <summary>
    ''' Returns a cached LDAP entry bound to the chosen DC and rooted at the domain's naming
    ''' context. The entry belongs to the cache: GetDCname disposes it when the DC choice expires
    ''' and Reset disposes it too, so callers should neither dispose it nor keep it past a refresh.
    ''' Returns Nothing when offline, when the domain cannot be translated or when no DC is listed
    ''' for it, and lets GetDCname's exception through when no DC answers.
    ''' </summary>
    Public Function GetDCdirectoryEntry(Optional domain As String = "") As DirectoryEntry
        _log.AddHeader1("GetDCdirectoryEntry")
        _log.AddText("Received Values                domain: " & domain, True, "GetDCdirectoryEntry")

        If Me.DomainMember = False Then
            Call WorkgroupException()
        End If

        ' An omitted domain means the computer's own domain.
        If String.IsNullOrEmpty(domain) Then domain = Me.ComputerDomainName
        _log.AddText($"Online: {Me.Online}", True, "GetDCdirectoryEntry")
        If Me.Online Then
            Dim dnsDomainName As String = If(domain.Contains("."), domain, GetDnsDomainNameFromNetBios(domain))
            _log.AddText($"Using DNS Domain Name: {dnsDomainName}", True, "GetDCdirectoryEntry")
            _log.AddText("Calling GetDCname()", True, "GetDCdirectoryEntry")
            ' GetDCname is also called for its side effect: a non-empty result guarantees an entry
            ' for dnsDomainName in _currentDomainControllers, which the lookup below relies on.
            If String.IsNullOrEmpty(dnsDomainName) OrElse String.IsNullOrEmpty(Me.GetDCname(dnsDomainName)) Then
                _log.AddText("No DC was found", True, "GetDCdirectoryEntry")
                _log.AddText("Returning Nothing", True, "GetDCdirectoryEntry")
                _log.AddLineBlank()
                Return Nothing
            End If

            Dim myItem As DomainControllerStruct = _currentDomainControllers(dnsDomainName)

            ' The first access after a DC is chosen builds the entry; the new struct keeps the
            ' same lastUsed, so swapping it into the dictionary leaves the expiry time unchanged.
            If myItem.directoryEntry Is Nothing Then
                _log.AddText($"Creating Domain Controller directoryEntry for DC {myItem.name} in cache for domain {dnsDomainName}", True, "GetDCdirectoryEntry")
                Dim myCacheItem As New DomainControllerStruct
                myCacheItem.lastUsed = myItem.lastUsed
                myCacheItem.name = myItem.name
                myCacheItem.directoryEntry = New DirectoryEntry($"LDAP://{myItem.name}/{ActiveDirectoryTools.GetDistinguishedNameFromDNSdomain(dnsDomainName)}", Nothing, Nothing, AuthenticationTypes.ServerBind)

                _log.AddText("Removing entry without directoryEntry", True, "GetDCdirectoryEntry")
                _currentDomainControllers.Remove(dnsDomainName)
                _log.AddText("Adding entry with directoryEntry", True, "GetDCdirectoryEntry")
                _currentDomainControllers.Add(dnsDomainName, myCacheItem)
                myItem = myCacheItem
            End If

            _log.AddText($"Returning DirectoryEntry with Path: {myItem.directoryEntry.Path}", True, "GetDCdirectoryEntry")
            _log.AddLineBlank()
            Return myItem.directoryEntry
        End If

        _log.AddText("Returning Nothing", True, "GetDCdirectoryEntry")
        _log.AddLineBlank()
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the DC host for a domain, reusing the cached choice until
    ''' DomainControllerRefreshTime passes. Otherwise it takes GetAllDCs(True) for the domain,
    ''' prefers the local machine when it qualifies, and else races the candidates. No candidates
    ''' gives an empty string and an event log entry; candidates that all fail raise
    ''' ActiveDirectoryObjectNotFoundException. Offline it returns an empty string.
    ''' </summary>
    Public Function GetDCname(Optional domain As String = "") As String
        _log.AddHeader1("GetDCname")
        _log.AddText("Received Values                domain: " & domain, True, "GetDCname")

        If Me.DomainMember = False Then
            Call WorkgroupException()
        End If

        If String.IsNullOrEmpty(domain) Then domain = Me.ComputerDomainName

        Dim result As String = String.Empty
        If Me.Online Then
            Dim dnsDomainName As String = If(domain.Contains("."), domain, GetDnsDomainNameFromNetBios(domain))
            _log.AddText($"Using DNS Domain Name: {dnsDomainName}", True, "GetDCname")
            SyncLock _lock
                _log.AddText("SyncLock On", True, "GetDCname")
                If _currentDomainControllers.ContainsKey(dnsDomainName) Then
                    Dim myItem As DomainControllerStruct = _currentDomainControllers(dnsDomainName)
                    _log.AddText($"lastUsed: {myItem.lastUsed.ToShortDateString} {myItem.lastUsed.ToLongTimeString}", True, "GetDCname")
                    ' An expired entry's directory entry is disposed and the entry removed, so the
                    ' code below picks a DC afresh and adds a new entry.
                    If Date.Now - myItem.lastUsed >= Me.DomainControllerRefreshTime Then
                        _log.AddText($"Removing Domain Controller name {myItem.name} from the cache due to cache refresh time.", True, "GetDCname")
                        If myItem.directoryEntry IsNot Nothing Then myItem.directoryEntry.Dispose()
                        _currentDomainControllers.Remove(dnsDomainName)
                    Else
                        _log.AddText($"Found valid Domain Controller name {myItem.name} in the cache.", True, "GetDCname")
                        result = myItem.name
                    End If
                Else
                    _log.AddText($"A Domain Controller entry for domain {dnsDomainName} was not found in the cache.", True, "GetDCname")
                End If

                ' The whole selection runs inside the shared lock, so a concurrent caller for the
                ' same domain waits and then finds the cached entry instead of racing again.
                If String.IsNullOrEmpty(result) Then
                    Dim prefferedDCs As List(Of String) = Me.GetAllDCs(True, dnsDomainName)
                    _log.AddText($"Targeting DC count: {prefferedDCs.Count}", True, "GetDCname")
                    If prefferedDCs.Count = 0 Then
                        System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexCore, $"No Domain Controllers could be found.", EventLogEntryType.Error, 3498)

                        result = String.Empty
                    Else
                        Dim computerFQDN As String = ActiveDirectoryTools.GetComputerFQDN()
                        ' No connection test is made for the local machine; it is picked only when
                        ' it is among the candidates and the requested domain is the machine's
                        ' own.
                        If prefferedDCs.Contains(computerFQDN) AndAlso ActiveDirectoryTools.GetComputerDnsDomainName = dnsDomainName Then
                            _log.AddText($"Using local computer as a Domain Controller for the domain {dnsDomainName}.", True, "GetDCname")
                            result = computerFQDN
                        Else
                            _log.AddText("Calling GetFirstValidDomainControllerAsync", True, "GetDCname")
                            Dim t As Task(Of String) = Me.GetFirstValidDomainControllerAsync(prefferedDCs)
                            result = t.GetAwaiter().GetResult()
                        End If

                        ' An empty result here means every candidate failed its rootDSE read.
                        If String.IsNullOrEmpty(result) Then
                            System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexCore, $"No Domain Controller could be contacted for the domain: {dnsDomainName}", EventLogEntryType.Error, 3497)

                            _log.AddText($"Throwing ActiveDirectoryObjectNotFoundException: No Domain Controller could be contacted for the domain: {dnsDomainName}", True, "GetDCname")
                            _log.AddLineBlank()
                            Throw New ActiveDirectoryObjectNotFoundException($"No Domain Controller could be contacted for the domain: {dnsDomainName}")
                        Else
                            _log.AddText($"Best DC for {dnsDomainName} found to be {result}", True, "GetDCname")

                            _log.AddText($"Adding Domain Controller name {result} to cache for domain {dnsDomainName}", True, "GetDCname")

                            ' lastUsed is the selection time that the expiry test above measures
                            ' from.
                            Dim myCacheItem As New DomainControllerStruct
                            myCacheItem.lastUsed = Date.Now
                            myCacheItem.name = result
                            _currentDomainControllers.Add(dnsDomainName, myCacheItem)
                            System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexCore, $"Using Domain Controller {result} for domain {dnsDomainName} since {myCacheItem.lastUsed.ToShortDateString} {myCacheItem.lastUsed.ToLongTimeString}", EventLogEntryType.Information, 1499)
                        End If
                    End If
                End If
            End SyncLock
            _log.AddText("SyncLock Off", True, "GetDCname")
        Else
            result = String.Empty
        End If

        _log.AddText($"Returning: {result}", True, "GetDCname")
        _log.AddLineBlank()
        Return result
    End Function

    ''' <summary>
    ''' Builds a searcher for one domain, either at the domain root through the cached
    ''' GetDCdirectoryEntry, or under searchRootPath (a relative DN placed in front of the domain
    ''' DN) on the chosen DC. Failures inside the Try, including GetDCname's exception, are logged
    ''' to the event log and give Nothing, as do an empty domain and being offline.
    ''' </summary>
    Public Function GetDomainSearcher(domain As String, Optional searchRootPath As String = "") As DirectorySearcher
        _log.AddHeader1("GetDomainSearcher")
        _log.AddText("Received Values                domain: " & domain, True, "GetDomainSearcher")
        _log.AddText("                       searchRootPath: " & searchRootPath, True, "GetDomainSearcher")

        If String.IsNullOrEmpty(domain) Then
            _log.AddLineBlank()
            Return Nothing
        End If

        If Me.DomainMember = False Then
            Call WorkgroupException()
        End If

        Dim result As DirectorySearcher = Nothing
        _log.AddText($"Online: {Me.Online}", True, "GetDomainSearcher")
        If Me.Online Then
            Dim dnsDomainName As String = If(domain.Contains("."), domain, GetDnsDomainNameFromNetBios(domain))
            _log.AddText($"Using DNS Domain Name: {dnsDomainName}", True, "GetDomainSearcher")
            Try
                If String.IsNullOrEmpty(searchRootPath) Then
                    ' This searcher shares the cached DC entry, so disposing the searcher must
                    ' leave that entry alive; no Disposed handler is attached here, unlike the
                    ' branch below.
                    result = New DirectorySearcher(Me.GetDCdirectoryEntry(dnsDomainName))
                    _log.AddText("Searcher created", True, "GetDomainSearcher")
                Else
                    _log.AddText("Getting Domain Controller...", True, "GetDomainSearcher")
                    Dim dcName As String = Me.GetDCname(dnsDomainName)
                    _log.AddText($"Using Domain Controller: {dcName}", True, "GetDomainSearcher")
                    Dim dcPath As String = $"LDAP://{dcName}/{searchRootPath},{ActiveDirectoryTools.GetDistinguishedNameFromDNSdomain(dnsDomainName)}"
                    _log.AddText($"Connecting to path: {dcPath}", True, "GetDomainSearcher")
                    Dim de As New DirectoryEntry(dcPath, Nothing, Nothing, AuthenticationTypes.ServerBind)
                    result = New DirectorySearcher(de)
                    ' This entry is owned by the searcher alone, so it is released when the caller
                    ' disposes the searcher.
                    AddHandler result.Disposed, Sub(sender As Object, e As EventArgs) de.Dispose()
                    _log.AddText("Searcher created", True, "GetDomainSearcher")
                End If
                If Me.DomainAccessTimeout.TotalSeconds > 0 Then
                    result.ClientTimeout = Me.DomainAccessTimeout
                    _log.AddText($"ClientTimeout: {Me.DomainAccessTimeout.TotalSeconds} seconds", True, "GetDomainSearcher")
                Else
                    _log.AddText($"ClientTimeout: Disabled", True, "GetDomainSearcher")
                End If
            Catch ex As Exception
                EventLog.WriteEntry(EventLogs.FenrirexCore, $"Unable to access the domain {domain} for searching.{vbCrLf}{ex.Message}", EventLogEntryType.Error, 3525)

                _log.AddText($"Error: {ex}", True, "GetDomainSearcher")
                result = Nothing
            End Try
        Else
            result = Nothing
        End If

        _log.AddText("Returning Searcher", True, "GetDomainSearcher")
        _log.AddLineBlank()
        Return result
    End Function

    ''' <summary>
    ''' Lists the direct children of entry that can be shown as containers: containers,
    ''' organizational units and builtinDomain objects, each as (display name, ADsPath, schema
    ''' class). The named system containers and the Domain Controllers OU are left out, and children
    ''' of other classes are ignored. The caller keeps ownership of entry.
    ''' </summary>
    Public Function GetContainers(entry As DirectoryEntry) As List(Of Tuple(Of String, String, String))
        Dim result As New List(Of Tuple(Of String, String, String))

        For Each childEntry As DirectoryEntry In entry.Children
            ' Each child is disposed when its iteration ends, skipped ones included, because
            ' Continue For leaves the Using block through its implicit Finally.
            Using childEntry
                Select Case childEntry.SchemaClassName

                    Case "container"
                        ' Names are compared exactly as the directory returns them, including the
                        ' "CN=" prefix and case.
                        If childEntry.Name = "CN=Keys" Then 'Not permitted for membership of a group.
                            Continue For
                        ElseIf childEntry.Name = "CN=Program Data" Then
                            Continue For
                        ElseIf childEntry.Name = "CN=Computers" Then
                            Continue For
                        ElseIf childEntry.Name = "CN=ForeignSecurityPrincipals" Then 'Not to be displayed
                            Continue For
                        ElseIf childEntry.Name = "CN=System" Then 'Not permitted for membership of a group.
                            Continue For
                        ElseIf childEntry.Name = "CN=Fenrirex External" Then
                            Continue For

                        Else
                            result.Add(Tuple.Create(GetDisplayNameFromLdapName(childEntry.Name), childEntry.Path, childEntry.SchemaClassName))
                        End If

                    Case "organizationalUnit"
                        If childEntry.Name = "OU=Domain Controllers" Then
                            Continue For
                        Else
                            result.Add(Tuple.Create(GetDisplayNameFromLdapName(childEntry.Name), childEntry.Path, childEntry.SchemaClassName))
                        End If

                    Case "builtinDomain"
                        result.Add(Tuple.Create(GetDisplayNameFromLdapName(childEntry.Name), childEntry.Path, childEntry.SchemaClassName))

                End Select
            End Using
        Next

        Return result
    End Function

    ''' <summary>
    ''' Removes every "CN=" and "OU=" occurrence and undoes RDN backslash escapes, e.g. "CN=Smith\,
    ''' Jo" becomes "Smith, Jo" and "OU=R\+D" becomes "R+D". Input without "=" is rejected with
    ''' ArgumentException.
    ''' </summary>
    Private Function GetDisplayNameFromLdapName(ldapName As String) As String
        If ldapName.Contains("=") = False Then Throw New ArgumentException("ldapName must contain an ""="" character from a CN.", ldapName)
        Return ldapName.Replace("CN=", "").Replace("OU=", "").Replace("\,", ",").Replace("\\", "\").Replace("\#", "#").Replace("\+", "+").Replace("\<", "<").Replace("\>", ">").Replace("\;", ";").Replace("\""", """").Replace("\=", "=").Replace("\ ", " ")
    End Function

    ''' <summary>
    ''' Searcher on the primary domain found by UpdateCurrentGC or given to SetPrimaryDomainName;
    ''' Nothing when that name is still empty or the manager is offline.
    ''' </summary>
    Public Function GetDomainPrimarySearcher() As DirectorySearcher
        _log.AddHeader1("GetDomainPrimarySearcher")

        If Me.DomainMember = False Then
            Call WorkgroupException()
        End If

        Dim mySearcher As DirectorySearcher = Nothing
        If String.IsNullOrEmpty(Me.PrimaryDomainName) Then
            _log.AddText($"PrimaryDomainName has not been found", True, "GetDomainPrimarySearcher")
        Else
            _log.AddText($"Online: {Me.Online}", True, "GetDomainPrimarySearcher")
            If Me.Online Then
                _log.AddText($"Calling GetDomainSearcher({Me.PrimaryDomainName})", True, "GetDomainPrimarySearcher")
                mySearcher = Me.GetDomainSearcher(Me.PrimaryDomainName)
            End If
        End If

        _log.AddText($"Returning searcher", True, "GetDomainPrimarySearcher")
        _log.AddLineBlank()
        Return mySearcher
    End Function

    ''' <summary>
    ''' RootDomainName comes from the rootDSE read in UpdateCurrentGC, so before the first online
    ''' selection it is empty and GetDomainSearcher returns Nothing.
    ''' </summary>
    Public Function GetDomainRootSearcher() As DirectorySearcher
        _log.AddHeader1("GetDomainRootSearcher")

        If Me.DomainMember = False Then
            Call WorkgroupException()
        End If

        Dim mySearcher As DirectorySearcher = Nothing
        _log.AddText($"Online: {Me.Online}", True, "GetDomainRootSearcher")
        If Me.Online Then
            _log.AddText($"Calling GetDomainSearcher({Me.RootDomainName})", True, "GetDomainRootSearcher")
            mySearcher = Me.GetDomainSearcher(Me.RootDomainName)
        End If

        _log.AddText($"Returning searcher", True, "GetDomainRootSearcher")
        _log.AddLineBlank()
        Return mySearcher
    End Function

    ''' <summary>
    ''' Uses the computer's domain as read again now, not the ComputerDomainName captured in the
    ''' constructor.
    ''' </summary>
    Public Function GetDomainMemberSearcher() As DirectorySearcher
        _log.AddHeader1("GetDomainMemberSearcher")

        If Me.DomainMember = False Then
            Call WorkgroupException()
        End If

        Dim mySearcher As DirectorySearcher = Nothing
        _log.AddText($"Online: {Me.Online}", True, "GetDomainMemberSearcher")
        If Me.Online Then
            Dim computerDomain As String = ActiveDirectoryTools.GetComputerDnsDomainName
            _log.AddText($"Calling GetDomainSearcher({computerDomain})", True, "GetDomainMemberSearcher")
            mySearcher = Me.GetDomainSearcher(computerDomain)
        End If

        _log.AddText("Returning searcher", True, "GetDomainMemberSearcher")
        _log.AddLineBlank()
        Return mySearcher
    End Function

    ''' <summary>
    ''' Refreshes the GC selection first, then wraps the shared GC entry in a new searcher with the
    ''' configured timeout. The searcher's SearchRoot is that shared entry, so callers dispose only
    ''' the searcher. Failures after the selection step are logged and give Nothing, while an
    ''' exception from UpdateCurrentGC itself propagates.
    ''' </summary>
    Public Function GetGlobalCatalogSearcher() As DirectorySearcher
        _log.AddHeader1("GetGlobalCatalogSearcher")

        If Me.DomainMember = False Then
            Call WorkgroupException()
        End If

        _log.AddText("Calling UpdateCurrentGC", True, "GetGlobalCatalogSearcher")
        ' This call may discard and rebuild the GC entry when the selection has expired, so each
        ' searcher is bound to the selection current at creation.
        Call UpdateCurrentGC()
        _log.AddText($"Using GC: {Me.CurrentGCName}", True, "GetGlobalCatalogSearcher")

        _log.AddText($"Online: {Me.Online}", True, "GetGlobalCatalogSearcher")
        Dim mySearcher As DirectorySearcher = Nothing
        If Me.Online Then
            Try
                _log.AddText($"Using Global Catalog: {Me.CurrentGCName}", True, "GetGlobalCatalogSearcher")
                ' Being Online with no name or no entry is reported as an error and turned into
                ' Nothing by the Catch below.
                If String.IsNullOrEmpty(Me.CurrentGCName) OrElse _globalCatalogDirectoryEntry Is Nothing Then
                    _log.AddText("Error: No Global Catalog could be found.", True, "GetGlobalCatalogSearcher")
                    Throw New ApplicationException("No Global Catalog could be found.")
                End If

                SyncLock _lock
                    _log.AddText("SyncLock On", True, "GetGlobalCatalogSearcher")
                    mySearcher = New DirectorySearcher(_globalCatalogDirectoryEntry)
                    _log.AddText("Searcher created", True, "GetGlobalCatalogSearcher")
                End SyncLock
                _log.AddText("SyncLock Off", True, "GetGlobalCatalogSearcher")

                If Me.DomainAccessTimeout.TotalSeconds > 0 Then
                    mySearcher.ClientTimeout = Me.DomainAccessTimeout
                    _log.AddText($"ClientTimeout: {Me.DomainAccessTimeout.TotalSeconds} seconds", True, "GetGlobalCatalogSearcher")
                Else
                    _log.AddText($"ClientTimeout: Disabled", True, "GetGlobalCatalogSearcher")
                End If
            Catch ex As Exception
                EventLog.WriteEntry(EventLogs.FenrirexCore, $"Unable to access a Global Catalog for searching.{vbCrLf}{ex.Message}", EventLogEntryType.Error, 3526)

                _log.AddText($"Error: {ex}", True, "GetGlobalCatalogSearcher")
                mySearcher = Nothing
            End Try
        Else
            mySearcher = Nothing
        End If

        _log.AddText("Returning searcher", True, "GetGlobalCatalogSearcher")
        _log.AddLineBlank()
        Return mySearcher
    End Function

    ''' <summary>
    ''' Returns the GUID of the CN=Configuration object, read once and then kept; while the
    ''' configuration entry comes back Nothing the method returns Nothing and tries again on the
    ''' next call.
    ''' </summary>
    Public Function GetForestConfigurationGuid() As String
        _log.AddHeader1("GetForestConfigurationGuid")

        If String.IsNullOrEmpty(_directoryId) Then
            ' Using accepts Nothing and then skips disposal; the If below handles that case.
            Using directoryEntry As DirectoryEntry = GetConfigurationDirectoryEntry()
                If directoryEntry IsNot Nothing Then
                    _log.AddText($"directoryEntry Path: {directoryEntry.Path}", True, "GetForestConfigurationGuid")
                    _directoryId = directoryEntry.Guid.ToString
                End If
            End Using
        Else
            _log.AddText("DirectoryID already exists.", True, "GetForestConfigurationGuid")
        End If

        _log.AddText($"Returning: {_directoryId}", True, "GetForestConfigurationGuid")
        _log.AddLineBlank()
        Return _directoryId
    End Function

    Private Function GetConfigurationDirectoryEntry() As DirectoryEntry
        _log.AddHeader2("GetConfigurationDirectoryEntry")

        If Me.DomainMember = False Then
            Call WorkgroupException()
        End If

        _log.AddText("Calling UpdateCurrentGC", True, "GetConfigurationDirectoryEntry")
        Call UpdateCurrentGC()
        _log.AddText($"Using GC: {Me.CurrentGCName}", True, "GetConfigurationDirectoryEntry")

        _log.AddText($"Online: {Me.Online}", True, "GetConfigurationDirectoryEntry")
        Dim result As DirectoryEntry = Nothing
        If Me.Online Then
            Try
                If String.IsNullOrEmpty(Me.CurrentGCName) Then
                    _log.AddText("Error: No Global Catalog could be found.", True, "GetConfigurationDirectoryEntry")
                    Throw New ApplicationException("No Global Catalog could be found.")
                End If

                Dim path As String = $"LDAP://{Me.CurrentGCName}/CN=Configuration,{Me.RootDomainNamingContext}"
                _log.AddText($"Connecting to path: {path}", True, "GetConfigurationDirectoryEntry")
                result = New DirectoryEntry(path, Nothing, Nothing, AuthenticationTypes.ServerBind)
                _log.AddText("Directory entry created", True, "GetConfigurationDirectoryEntry")
            Catch ex As Exception
                EventLog.WriteEntry(EventLogs.FenrirexCore, $"Unable to access LDAP://{Me.CurrentGCName}/CN=Configuration,{Me.RootDomainNamingContext} entry.{vbCrLf}{ex.Message}", EventLogEntryType.Error, 3529)

                _log.AddText($"Error: {ex}", True, "GetConfigurationDirectoryEntry")
                result = Nothing
            End Try
        Else
            result = Nothing
        End If

        _log.AddText("Returning directory entry", True, "GetConfigurationDirectoryEntry")
        _log.AddLineBlank()
        Return result
    End Function

    ''' <summary>
    ''' Same as GetConfigurationDirectoryEntry but one level down at CN=Partitions, which holds the
    ''' uPNSuffixes attribute and the crossRef objects read by the loaders.
    ''' </summary>
    Private Function GetConfigurationPartitionDirectoryEntry() As DirectoryEntry
        _log.AddHeader2("GetConfigurationPartitionDirectoryEntry")

        If Me.DomainMember = False Then
            Call WorkgroupException()
        End If

        _log.AddText("Calling UpdateCurrentGC", True, "GetConfigurationPartitionDirectoryEntry")
        Call UpdateCurrentGC()
        _log.AddText($"Using GC: {Me.CurrentGCName}", True, "GetConfigurationPartitionDirectoryEntry")

        _log.AddText($"Online: {Me.Online}", True, "GetConfigurationPartitionDirectoryEntry")
        Dim result As DirectoryEntry = Nothing
        If Me.Online Then
            Try
                If String.IsNullOrEmpty(Me.CurrentGCName) Then
                    _log.AddText("Error: No Global Catalog could be found.", True, "GetConfigurationPartitionDirectoryEntry")
                    Throw New ApplicationException("No Global Catalog could be found.")
                End If

                Dim path As String = $"LDAP://{Me.CurrentGCName}/CN=Partitions,CN=Configuration,{Me.RootDomainNamingContext}"
                _log.AddText($"Connecting to path: {path}", True, "GetConfigurationPartitionDirectoryEntry")
                result = New DirectoryEntry(path, Nothing, Nothing, AuthenticationTypes.ServerBind)
                _log.AddText("Directory entry created", True, "GetConfigurationPartitionDirectoryEntry")
            Catch ex As Exception
                EventLog.WriteEntry(EventLogs.FenrirexCore, $"Unable to access LDAP://{Me.CurrentGCName}/CN=Partitions,CN=Configuration,{Me.RootDomainNamingContext} entry.{vbCrLf}{ex.Message}", EventLogEntryType.Error, 3528)

                _log.AddText($"Error: {ex}", True, "GetConfigurationPartitionDirectoryEntry")
                result = Nothing
            End Try
        Else
            result = Nothing
        End If

        _log.AddText("Returning directory entry", True, "GetConfigurationPartitionDirectoryEntry")
        _log.AddLineBlank()
        Return result
    End Function

    ''' <summary>
    ''' Searcher rooted at the partitions container, used by LoadForestDomainNames; unlike the GC
    ''' searcher it owns its root, released through the Disposed handler below. The GC refresh
    ''' happens inside GetConfigurationPartitionDirectoryEntry.
    ''' </summary>
    Private Function GetConfigurationPartitionSearcher() As DirectorySearcher
        _log.AddHeader2("GetConfigurationPartitionSearcher")

        If Me.DomainMember = False Then
            Call WorkgroupException()
        End If

        _log.AddText($"Online: {Me.Online}", True, "GetConfigurationPartitionSearcher")
        Dim mySearcher As DirectorySearcher = Nothing
        If Me.Online Then
            Try
                _log.AddText("Calling GetConfigurationPartitionDirectoryEntry", True, "GetConfigurationPartitionSearcher")
                Dim searchRoot As DirectoryEntry = GetConfigurationPartitionDirectoryEntry()
                mySearcher = New DirectorySearcher(searchRoot)
                ' The null-conditional dispose covers the case where the entry call returned
                ' Nothing.
                AddHandler mySearcher.Disposed, Sub(sender As Object, e As EventArgs) searchRoot?.Dispose()
                _log.AddText("Searcher created", True, "GetConfigurationPartitionSearcher")

                If _DomainAccessTimeout.TotalSeconds > 0 Then
                    mySearcher.ClientTimeout = _DomainAccessTimeout
                    _log.AddText($"ClientTimeout: {_DomainAccessTimeout.TotalSeconds} seconds", True, "GetConfigurationPartitionSearcher")
                Else
                    _log.AddText($"ClientTimeout: Disabled", True, "GetConfigurationPartitionSearcher")
                End If
            Catch ex As Exception
                EventLog.WriteEntry(EventLogs.FenrirexCore, $"Unable to access the domain {Me.RootDomainName} for searching.{vbCrLf}{ex.Message}", EventLogEntryType.Error, 3527)

                _log.AddText($"Error: {ex}", True, "GetConfigurationPartitionSearcher")
                mySearcher = Nothing
            End Try
        Else
            mySearcher = Nothing
        End If

        _log.AddText("Returning searcher", True, "GetConfigurationPartitionSearcher")
        _log.AddLineBlank()
        Return mySearcher
    End Function

    ''' <summary>
    ''' Translates a DNS domain name to its NetBIOS name through the index-aligned lists; empty
    ''' input and names without a dot are returned unchanged as already NetBIOS. The lowercased name
    ''' must be in DomainDnsNames: otherwise IndexOf gives -1 and the list indexer throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Public Function GetNetBiosDomainNameFromDns(dnsDomainName As String) As String
        _log.AddHeader1("GetNetBiosDomainNameFromDns")
        _log.AddText("Received Values   dnsDomainName: " & dnsDomainName, True, "GetNetBiosDomainNameFromDns")

        If String.IsNullOrEmpty(dnsDomainName) OrElse dnsDomainName.Contains(".") = False Then Return dnsDomainName
        If Me.DomainMember = False Then
            Call WorkgroupException()
        End If

        Dim IndexNumber As Integer = Me.DomainDnsNames.IndexOf(dnsDomainName.ToLower)
        Dim result As String = Me.DomainNetBiosNames(IndexNumber)

        _log.AddText($"Returning: {result}", True, "GetNetBiosDomainNameFromDns")
        _log.AddLineBlank()
        Return result
    End Function

    Public Function GetLdapPathWithServerFqdn(LDAPPath As String) As String
        _log.AddHeader1("GetLdapPathWithServerFqdn")
        _log.AddText("Received Values              LDAPPath: " & LDAPPath, True, "GetLdapPathWithServerFqdn")

        If Me.DomainMember = False Then
            Call WorkgroupException()
        End If

        Dim result As String
        _log.AddText($"Online: {Me.Online}", True, "GetLdapPathWithServerFqdn")
        If Me.Online Then
            Dim serverFQDN As String

            If InStr(LDAPPath, "LDAP://", CompareMethod.Text) <> 0 Then
                Dim dnsDomain As String = ActiveDirectoryTools.GetDNSdomainFromLDAPpath(LDAPPath)
                _log.AddText($"domain: {dnsDomain}", True, "GetLdapPathWithServerFqdn")
                serverFQDN = GetDCname(dnsDomain)
                _log.AddText($"serverFQDN: {serverFQDN}", True, "GetLdapPathWithServerFqdn")

                Dim resourcePath As String = LDAPPath.Replace("LDAP://", "")
                Dim slashIndex As Integer = resourcePath.IndexOf("/"c)
                If slashIndex > 0 AndAlso resourcePath(slashIndex - 1) <> "\"c Then resourcePath = resourcePath.Substring(slashIndex + 1)
                result = $"LDAP://{serverFQDN}/{resourcePath}"

            ElseIf InStr(LDAPPath, "GC://", CompareMethod.Text) <> 0 Then
                serverFQDN = Me.CurrentGCName
                _log.AddText($"serverFQDN: {serverFQDN}", True, "GetLdapPathWithServerFqdn")

                Dim resourcePath As String = LDAPPath.Replace("GC://", "")
                Dim slashIndex As Integer = resourcePath.IndexOf("/"c)
                If slashIndex > 0 AndAlso resourcePath(slashIndex - 1) <> "\"c Then resourcePath = resourcePath.Substring(slashIndex + 1)
                result = $"GC://{serverFQDN}/{resourcePath}"
            Else
                result = String.Empty
            End If
        Else
            result = String.Empty
        End If

        _log.AddText($"Returning: {result}", True, "GetLdapPathWithServerFqdn")
        _log.AddLineBlank()
        Return result
    End Function

    ''' <summary>
    ''' Translates a NetBIOS domain name to DNS through the aligned lists after uppercasing it, e.g.
    ''' "corp" finds "CORP" and returns the DNS name at the same index. Dotted input is returned
    ''' unchanged without the workgroup check, and an empty or unknown name gives an empty string.
    ''' </summary>
    Public Function GetDnsDomainNameFromNetBios(netBiosDomainName As String) As String
        _log.AddHeader1("GetDNSDomainNameFromNetBios")
        _log.AddText("Received Values netBiosDomainName: " & netBiosDomainName, True, "GetDnsDomainNameFromNetBios")

        Dim result As String = String.Empty
        If String.IsNullOrEmpty(netBiosDomainName) = False Then
            If netBiosDomainName.Contains(".") Then
                result = netBiosDomainName
            Else
                If Me.DomainMember = False Then
                    Call WorkgroupException()
                End If

                Dim myIndex As Integer = Me.DomainNetBiosNames.IndexOf(netBiosDomainName.ToUpper)
                If myIndex = -1 Then
                    result = String.Empty
                Else
                    result = Me.DomainDnsNames(myIndex)
                End If
            End If
        End If

        _log.AddText($"Returning: {result}", True, "GetDnsDomainNameFromNetBios")
        _log.AddLineBlank()
        Return result
    End Function

    ''' <summary>
    ''' Finds the DNS domain of a computer and caches non-empty answers by lowercased name. A dotted
    ''' name gives the text after its first dot, e.g. "pc1.sales.corp.example.com" gives
    ''' "sales.corp.example.com", whether or not that domain is in DomainDnsNames. A short name is
    ''' looked up in the global catalog and needs exactly one matching computer; zero or several
    ''' matches give an empty string that is not cached, so the next call searches again.
    ''' </summary>
    Public Function GetDnsDomainNameFromComputerName(computerName As String) As String
        _log.AddHeader1("GetDomainNameFromComputerName")
        _log.AddText("Received Values      computerName: " & computerName, True, "GetDnsDomainNameFromComputerName")

        Dim result As String = String.Empty
        If String.IsNullOrEmpty(computerName) = False Then
            computerName = computerName.ToLower
            ' The cache is checked before any directory access, so a cached name is answered even
            ' while offline.
            If _computerDomainsCache.ContainsKey(computerName) Then
                _log.AddText($"Entry found in cache: {computerName}", True, "GetDnsDomainNameFromComputerName")
                result = _computerDomainsCache.Item(computerName).ToString
            Else
                If computerName.Contains(".") Then
                    For Each dnsDomainName In DomainDnsNames
                        If computerName.Substring(computerName.IndexOf(".") + 1) = dnsDomainName Then
                            result = dnsDomainName
                            _log.AddText($"Found Domain Name: {result}", True, "GetDnsDomainNameFromComputerName")
                            Exit For
                        End If
                    Next

                    If String.IsNullOrEmpty(result) Then
                        result = computerName.Substring(computerName.IndexOf(".") + 1)
                    End If
                Else
                    Dim mySearcher As DirectorySearcher = GetGlobalCatalogSearcher()
                    mySearcher.SearchScope = SearchScope.Subtree
                    ' Escapes backslash first and then *, (, ) and NUL in LDAP filter-value form
                    ' so those characters are matched literally; the backslash has to go first or
                    ' the escapes added afterwards would be escaped again.
                    mySearcher.Filter = $"(&(objectClass=computer)(cn={computerName.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")}))"
                    mySearcher.PropertyNamesOnly = True
                    mySearcher.FindAll()
                    Using mySearchResultCollection As SearchResultCollection = mySearcher.FindAll
                        _log.AddText($"mySearchResultCollection.Count: {mySearchResultCollection.Count}", True, "GetDnsDomainNameFromComputerName")
                        ' With the same cn in several domains there is more than one hit, and the
                        ' method returns an empty string rather than pick one.
                        If mySearchResultCollection.Count = 1 Then
                            Dim paths As String = mySearchResultCollection.Item(0).Path
                            _log.AddText($"dn: {paths}", True, "GetDnsDomainNameFromComputerName")
                            result = ActiveDirectoryTools.GetDNSdomainFromLDAPpath(paths)
                        End If
                    End Using
                End If

                If String.IsNullOrEmpty(result) = False Then
                    _log.AddText($"Caching entry: {computerName} - {result}", True, "GetDnsDomainNameFromComputerName")
                    _computerDomainsCache.Add(computerName, result)
                End If
            End If
        End If

        _log.AddText($"Returning: {result}", True, "GetDnsDomainNameFromComputerName")
        _log.AddLineBlank()
        Return result
    End Function

    ''' <summary>
    ''' Always throws ApplicationException; callers use it as a guard when DomainMember is False, so
    ''' code after the call runs only on domain members.
    ''' </summary>
    Private Sub WorkgroupException()
        _log.AddHeader2("WorkgroupException")
        _log.AddText($"DomainMember: {Me.DomainMember}", True, "WorkgroupException")
        _log.AddText("Throwing exception: Unable to process request on a workgroup based machine.", True, "WorkgroupException")
        _log.AddLineBlank()

        Throw New ApplicationException("Unable to process request on a workgroup based machine.")
    End Sub

    ''' <summary>
    ''' Registers the event source under the Application log if it is missing, then takes this
    ''' manager's logfile from the shared Singleton. Any failure is written to the event log and
    ''' rethrown as ApplicationException, which propagates out of New, since every method writes
    ''' through _log.
    ''' </summary>
    Private Sub InitialiseLog()
        Try
            If Not EventLog.SourceExists(EventLogs.FenrirexCore) Then
                EventLog.CreateEventSource(EventLogs.FenrirexCore, "Application")
            End If

            ' _log is set only here, once per instance.
            If _log Is Nothing Then

                'set log name and log path
                _log = Singleton.Instance.GetLogfile(LogfileName, False)

                _log.AddHeader1("Fenrirex Active Directory Domain Controller Manager Log")
                _log.AddText($"   LoggingFolder    : {_log.LogFilePath}", True, "InitialiseLog")
                _log.AddLineBlank()
            End If
        Catch ex As Exception
            EventLog.WriteEntry(EventLogs.FenrirexCore, $"An unexpected error occurred initialising the log file.{vbCrLf}{ex.Message}", EventLogEntryType.Error, 3509)
            Throw New ApplicationException("An unexpected error occurred initialising the log file.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a connection test for every candidate at once and returns the first host name any
    ''' test reports, or Nothing when every test fails or the list is empty. Completion order
    ''' decides, not list order; tests never throw, so awaiting a finished one only yields a name or
    ''' Nothing.
    ''' </summary>
    Private Async Function GetFirstValidGlobalCatalogAsync(gcNames As List(Of String)) As Task(Of String)
        If gcNames Is Nothing Then Throw New ArgumentNullException("gcNames")
        Dim cts = New CancellationTokenSource()
        Dim gcTesterList As New List(Of Task(Of String))

        For Each gcName In gcNames
            Dim gcTest = TestGlobalCatalogAsync(gcName, cts.Token)
            gcTesterList.Add(gcTest)
        Next

        ' Wait for the first successful gc response
        While gcTesterList.Count > 0
            ' WhenAny returns the first finished task among those still pending; removing it lets
            ' the next pass wait on the rest.
            Dim finishedTestTask As Task(Of String) = Await Task.WhenAny(gcTesterList.ToArray()).ConfigureAwait(False)
            gcTesterList.Remove(finishedTestTask)
            ' The task has already completed, so this await returns at once.
            Dim validGC As String = Await finishedTestTask.ConfigureAwait(False)
            If validGC IsNot Nothing Then
                ' We have a winner!
                cts.Cancel()
                ' Cancelling the token before this return stops tests not yet started by Task.Run
                ' and makes running ones return Nothing once their bind finishes; the remaining
                ' tasks are not awaited.
                Return finishedTestTask.Result
            End If
        End While

        ' If we get this far no successful gc requests were performed
        Return Nothing
    End Function

    ''' <summary>
    ''' Same race as GetFirstValidGlobalCatalogAsync, using LDAP rootDSE tests against domain
    ''' controllers; GetDCname calls it while holding the shared lock, and its tests do not take
    ''' that lock.
    ''' </summary>
    Private Async Function GetFirstValidDomainControllerAsync(dcNames As List(Of String)) As Task(Of String)
        If dcNames Is Nothing Then Throw New ArgumentNullException("dcNames")
        Dim cts = New CancellationTokenSource()
        Dim dcTesterList As New List(Of Task(Of String))

        For Each dcName In dcNames
            Dim dcTest = TestDomainControllerAsync(dcName, cts.Token)
            dcTesterList.Add(dcTest)
        Next

        ' Wait for the first successful dc response
        While dcTesterList.Count > 0
            Dim finishedTestTask As Task(Of String) = Await Task.WhenAny(dcTesterList.ToArray()).ConfigureAwait(False)
            dcTesterList.Remove(finishedTestTask)
            Dim validDC As String = Await finishedTestTask.ConfigureAwait(False)
            If validDC IsNot Nothing Then
                ' We have a winner!
                cts.Cancel()
                Return finishedTestTask.Result
            End If
        End While

        ' If we get this far no successful dc requests were performed
        Return Nothing
    End Function

    ''' <summary>
    ''' Binds to the candidate's rootDSE through the GC scheme on a thread-pool thread and returns
    ''' the server's own dnsHostName, lowercased; every failure, cancellation included, is logged
    ''' and turned into Nothing. The returned name may differ from the one tested, and when this
    ''' test wins it is the returned name that becomes CurrentGCName.
    ''' </summary>
    Private Async Function TestGlobalCatalogAsync(gcName As String, token As CancellationToken) As Task(Of String)
        _log.AddHeader2("TestGlobalCatalogAsync")
        _log.AddText("Received Value                 gcName: " & gcName, True, "TestGlobalCatalogAsync")

        If String.IsNullOrEmpty(gcName) Then
            _log.AddLineBlank()
            Return Nothing
        End If

        gcName = gcName.ToLower()

        Try
            Dim de2Path As String = $"GC://{gcName}/RootDSE"
            _log.AddText($"Connecting to path: {de2Path}", True, "TestGlobalCatalogAsync")
            ' The bind blocks, so Task.Run moves it off the caller's thread; the token passed here
            ' only keeps the work from starting once cancelled.
            Dim dnsName As String = Await Task.Run(Function()
                                                       Using de As New DirectoryEntry(de2Path, Nothing, Nothing, AuthenticationTypes.ServerBind)
                                                           _log.AddText("Getting dnsHostName", True, "TestGlobalCatalogAsync")
                                                           Dim myDnsHostName As String = de.Properties("dnsHostName").Value.ToString.ToLower
                                                           _log.AddText($"Found dnsHostName: {myDnsHostName}", True, "TestGlobalCatalogAsync")
                                                           Return myDnsHostName
                                                       End Using
                                                   End Function, token).ConfigureAwait(False)

            ' A test that finishes after another has won returns Nothing here, so only the
            ' winner's result is used.
            token.ThrowIfCancellationRequested()
            ' A mismatch is logged but not treated as a failure.
            If gcName <> dnsName Then _log.AddText($"Warning: DNS name mismatch. The GC name {gcName} was connected to but {dnsName} was returned from AD.", True, "TestGlobalCatalogAsync")
            _log.AddText($"Returning: {dnsName}", True, "TestGlobalCatalogAsync")
            _log.AddLineBlank()
            Return dnsName
        Catch ex As TaskCanceledException
            _log.AddText($"Task Canceled connecting to {gcName}", True, "TestGlobalCatalogAsync")
            _log.AddLineBlank()
            Return Nothing
        Catch ex As OperationCanceledException
            _log.AddText($"Operation Canceled connecting to {gcName}", True, "TestGlobalCatalogAsync")
            _log.AddLineBlank()
            Return Nothing
        Catch ex As COMException
            _log.AddText($"COM Error connecting to {gcName}: {ex.Message}", True, "TestGlobalCatalogAsync")
            _log.AddLineBlank()
            Return Nothing
        Catch ex As Exception
            _log.AddText($"Error connecting to {gcName}: {ex}", True, "TestGlobalCatalogAsync")
            _log.AddLineBlank()
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' LDAP counterpart of TestGlobalCatalogAsync for domain controllers, with the same
    ''' cancellation and failure handling and less logging inside the worker lambda.
    ''' </summary>
    Private Async Function TestDomainControllerAsync(dcName As String, token As CancellationToken) As Task(Of String)
        _log.AddHeader2("TestDomainControllerAsync")
        _log.AddText("Received Value                 dcName: " & dcName, True, "TestDomainControllerAsync")

        If String.IsNullOrEmpty(dcName) Then
            _log.AddLineBlank()
            Return Nothing
        End If

        dcName = dcName.ToLower()

        Try
            Dim dcPath As String = $"LDAP://{dcName}/RootDSE"
            _log.AddText($"Connecting to path: {dcPath}", True, "TestDomainControllerAsync")
            Dim dnsName As String = Await Task.Run(Function()
                                                       Using de As New DirectoryEntry(dcPath, Nothing, Nothing, AuthenticationTypes.ServerBind)
                                                           Return de.Properties("dnsHostName").Value.ToString.ToLower
                                                       End Using
                                                   End Function, token).ConfigureAwait(False)
            token.ThrowIfCancellationRequested()
            If dcName <> dnsName Then _log.AddText($"Warning: DNS name mismatch. The DC name {dcName} was connected to but {dnsName} was returned from AD.", True, "TestDomainControllerAsync")
            _log.AddText($"Returning: {dnsName}", True, "TestDomainControllerAsync")
            _log.AddLineBlank()
            Return dnsName
        Catch ex As TaskCanceledException
            _log.AddText($"Task Canceled", True, "TestDomainControllerAsync")
            _log.AddLineBlank()
            Return Nothing
        Catch ex As OperationCanceledException
            _log.AddText($"Operation Canceled", True, "TestDomainControllerAsync")
            _log.AddLineBlank()
            Return Nothing
        Catch ex As COMException
            _log.AddText($"COM Error: {ex.Message}", True, "TestDomainControllerAsync")
            _log.AddLineBlank()
            Return Nothing
        Catch ex As Exception
            _log.AddText($"Error: {ex}", True, "TestDomainControllerAsync")
            _log.AddLineBlank()
            Return Nothing
        End Try
    End Function

End Class
