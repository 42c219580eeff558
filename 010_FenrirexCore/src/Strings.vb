' Holds policy loading, cloud connection point routing and shared constants.
' AuthenticationServerManagerPolicy reads its values from the registry in one Load call. For each
' value it falls back to a default of its own and caps the time spans, then exposes the results
' through properties. CloudConnectionPoint maps Location members to host templates carrying a {n}
' placeholder and back, and GetCcpProxyHost fills that placeholder with a subdomain number picked
' from a hash of the message ID. Its shared constructor opens a log file before any shared member
' runs. The remaining types only hold event log source names and ids, group names and token scope
' strings.
Imports System.ComponentModel
Imports System.DirectoryServices
Imports System.IdentityModel.Tokens.Jwt
Imports System.Net
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Each property wraps a private field that Load fills; the setters let a caller override a value
''' afterwards without touching the registry.
''' </summary>
Public Class AuthenticationServerManagerPolicy

  Public Property FenrirexServerNames As String()
    Get
      Return _FenrirexServerNames
    End Get
    Set(value As String())
      _FenrirexServerNames = value
    End Set
  End Property
  Private _FenrirexServerNames As String()

  Public Property FenrirexServerPort As Integer
    Get
      Return _FenrirexServerPort
    End Get
    Set(value As Integer)
      _FenrirexServerPort = value
    End Set
  End Property
  Private _FenrirexServerPort As Integer

  Public Property FenrirexServerDisableSsl As Boolean
    Get
      Return _FenrirexServerDisableSsl
    End Get
    Set(value As Boolean)
      _FenrirexServerDisableSsl = value
    End Set
  End Property
  Private _FenrirexServerDisableSsl As Boolean

  Public Property FenrirexServerRefreshTime As System.TimeSpan
    Get
      Return _FenrirexServerRefreshTime
    End Get
    Set(value As TimeSpan)
      _FenrirexServerRefreshTime = value
    End Set
  End Property
  Private _FenrirexServerRefreshTime As System.TimeSpan

  Public Property FenrirexServerAccessTimeout As System.TimeSpan
    Get
      Return _FenrirexServerAccessTimeout
    End Get
    Set(value As System.TimeSpan)
      _FenrirexServerAccessTimeout = value
    End Set
  End Property
  Private _FenrirexServerAccessTimeout As System.TimeSpan

  Public Property ExternalAccessServerTimeout As System.TimeSpan
    Get
      Return _ExternalAccessServerTimeout
    End Get
    Set(value As System.TimeSpan)
      _ExternalAccessServerTimeout = value
    End Set
  End Property
  Private _ExternalAccessServerTimeout As System.TimeSpan

  Public Property OfflineAccessTimeout As System.TimeSpan
    Get
      Return _OfflineAccessTimeout
    End Get
    Set(value As System.TimeSpan)
      _OfflineAccessTimeout = value
    End Set
  End Property
  Private _OfflineAccessTimeout As System.TimeSpan

  Public Property DomainAccessTimeout As System.TimeSpan
    Get
      Return _DomainAccessTimeout
    End Get
    Set(value As System.TimeSpan)
      _DomainAccessTimeout = value
    End Set
  End Property
  Private _DomainAccessTimeout As System.TimeSpan

  Public Property ExternalAccessServerAddress As String
    Get
      Return _ExternalAccessServerAddress
    End Get
    Set(value As String)
      _ExternalAccessServerAddress = value
    End Set
  End Property
  Private _ExternalAccessServerAddress As String

  ''' <summary>The older desktop agent's (022) policy: work with the directory itself (4.x servers).</summary>
  Public Property UseLegacyFenrirexServers As Boolean

  ''' <summary>
  ''' The log is kept for Load, which writes to it on every read, so it must not be Nothing.
  ''' </summary>
  Public Sub New(log As Logfile)
    _log = log
  End Sub
  Private _log As Logfile

  ''' <summary>
  ''' Reads nine registry values one by one, each in its own Try, so a value that fails to read or
  ''' convert only drops that value to its default and logs it. Results are held in locals and
  ''' copied to the fields together after all reads; UseLegacyFenrirexServers is not set here.
  ''' </summary>
  Public Sub Load()
    _log.AddHeader1("Load")

    ' Load registry policy
    Dim reg As New Registry()

    ' FenrirexServerNames
    Dim serverNames As String() = Nothing
    Try
      ' The value is a comma-separated list; the empty default yields one empty part, which the
      ' check below skips, so serverNames stays Nothing.
      Dim fenrirexServerNamesTemp = CStr(reg.GetValue("FenrirexServerNames", RegistryValueKind.String, ""))

      _log.AddText($"FenrirexServerNames: {fenrirexServerNamesTemp}", True, "Load")
      Dim FenrirexServerNameList As New List(Of String)
      Dim parts As String() = fenrirexServerNamesTemp.Split(",") 'Split the input string by , and check each part individually
      For Each part As String In parts
        Dim cleanPart As String = part.Trim() ' Trim any leading/trailing spaces (optional)

        ' Blank parts and exact repeats are dropped before validation, e.g. "srv1, srv1 ,srv2"
        ' keeps srv1 and srv2 if both pass IsValidDnsName; Contains compares case-sensitively, so
        ' SRV1 and srv1 would both stay.
        If Not String.IsNullOrEmpty(cleanPart) AndAlso Not FenrirexServerNameList.Contains(cleanPart) Then 'This "if" check should not be needed, but is there to make the code more feature complete
          If Common.IsValidDnsName(cleanPart) Then
            FenrirexServerNameList.Add(cleanPart)
          Else
            _log.AddText($"WARNING - Invalid DNS entry: {cleanPart}", True, "Load")
          End If
        End If

        ' Runs inside the loop, so serverNames is rebuilt from the list after each part; the last
        ' pass leaves the full list, and if no part was valid it stays Nothing.
        If FenrirexServerNameList.Count > 0 Then
          serverNames = FenrirexServerNameList.ToArray
        End If
      Next
    Catch ex As Exception
      serverNames = Nothing
      _log.AddText("FenrirexServerNames: Not Set. Using default value Nothing", True, "Load")
    End Try

    ' FenrirexServerPort
    Dim serverPort As Integer
    Try
      ' Stored as a string and converted here; only a failed read or conversion falls back to
      ' 14443, and no range check is applied.
      serverPort = Convert.ToInt32(reg.GetValue("FenrirexServerPort", RegistryValueKind.String, "14443"))
      _log.AddText($"FenrirexServerPort: {serverPort}", True, "Load")
    Catch ex As Exception
      serverPort = 14443
      _log.AddText($"FenrirexServerPort: Not Set. Using default value '{serverPort}'", True, "Load")
    End Try

    ' FenrirexServerDisableSsl
    Dim disableSsl As Boolean
    Try
      ' If the read returns a number, Convert.ToBoolean treats any non-zero value as True.
      disableSsl = Convert.ToBoolean(reg.GetValue("FenrirexServerDisableSsl", RegistryValueKind.DWord, False))
      _log.AddText($"FenrirexServerDisableSsl: {disableSsl}", True, "Load")
    Catch ex As Exception
      disableSsl = False
      _log.AddText($"FenrirexServerDisableSsl: Not Set. Using default value {disableSsl}", True, "Load")
    End Try

    ' FenrirexServerRefreshTime
    Dim refreshTime As TimeSpan
    Try
      ' The value is in minutes and is logged before the cap below, e.g. 2000 is logged as 2000
      ' and then cut to 1440 (24 hours); only an upper bound is enforced.
      refreshTime = TimeSpan.FromMinutes(Convert.ToInt32(reg.GetValue("FenrirexServerRefreshTime", RegistryValueKind.DWord, 60)))
      _log.AddText($"FenrirexServerRefreshTime: {refreshTime.TotalMinutes} minutes", True, "Load")
      If refreshTime > TimeSpan.FromMinutes(24 * 60) Then
        _log.AddText("Limiting FenrirexServerRefreshTime to 1440 minutes", True, "Load")
        refreshTime = TimeSpan.FromMinutes(24 * 60)
      End If
    Catch ex As Exception
      refreshTime = TimeSpan.FromMinutes(60)
      _log.AddText($"FenrirexServerRefreshTime: Not Set. Using default value {refreshTime.TotalMinutes} minutes", True, "Load")
    End Try

    ' FenrirexServerAccessTimeout
    Dim accessTimeout As TimeSpan
    Try
      ' The value is in seconds with a 120-second cap, e.g. 300 becomes 120 while the default of
      ' 10 passes unchanged.
      accessTimeout = TimeSpan.FromSeconds(Convert.ToInt32(reg.GetValue("FenrirexServerAccessTimeout", RegistryValueKind.DWord, 10)))
      _log.AddText($"FenrirexServerAccessTimeout: {accessTimeout.TotalSeconds} seconds", True, "Load")
      If accessTimeout > TimeSpan.FromSeconds(120) Then
        _log.AddText("Limiting FenrirexServerAccessTimeout to 120 seconds", True, "Load")
        accessTimeout = TimeSpan.FromSeconds(120)
      End If
    Catch ex As Exception
      accessTimeout = TimeSpan.FromSeconds(10)
      _log.AddText($"FenrirexServerAccessTimeout: Not Set. Using default value {accessTimeout.TotalSeconds} seconds", True, "Load")
    End Try

    ' ExternalAccessServerTimeout
    Dim externalTimeout As TimeSpan
    Try
      ' Same pattern in seconds: default 8, capped at 60.
      externalTimeout = TimeSpan.FromSeconds(Convert.ToInt32(reg.GetValue("ExternalAccessServerTimeout", RegistryValueKind.DWord, 8)))
      _log.AddText($"ExternalAccessServerTimeout: {externalTimeout.TotalSeconds} seconds", True, "Load")
      If externalTimeout > TimeSpan.FromSeconds(60) Then
        _log.AddText("Limiting ExternalAccessServerTimeout to 60 seconds", True, "Load")
        externalTimeout = TimeSpan.FromSeconds(60)
      End If
    Catch ex As Exception
      externalTimeout = TimeSpan.FromSeconds(8)
      _log.AddText($"ExternalAccessServerTimeout: Not Set. Using default value {externalTimeout.TotalSeconds} seconds", True, "Load")
    End Try

    ' OfflineAccessTimeout
    Dim offlineTimeout As TimeSpan
    Try
      ' Default 4 seconds, capped at 30.
      offlineTimeout = TimeSpan.FromSeconds(Convert.ToInt32(reg.GetValue("OfflineAccessTimeout", RegistryValueKind.DWord, 4)))
      _log.AddText($"OfflineAccessTimeout: {offlineTimeout.TotalSeconds} seconds", True, "Load")
      If offlineTimeout > TimeSpan.FromSeconds(30) Then
        _log.AddText("Limiting OfflineAccessTimeout to 30 seconds", True, "Load")
        offlineTimeout = TimeSpan.FromSeconds(30)
      End If
    Catch ex As Exception
      offlineTimeout = TimeSpan.FromSeconds(4)
      _log.AddText($"OfflineAccessTimeout: Not Set. Using default value {offlineTimeout.TotalSeconds} seconds", True, "Load")
    End Try

    ' DomainAccessTimeout
    Dim domainTimeout As TimeSpan
    Try
      ' Default 15 seconds, capped at 120, the same cap as the server access timeout.
      domainTimeout = TimeSpan.FromSeconds(Convert.ToInt32(reg.GetValue("DomainAccessTimeout", RegistryValueKind.DWord, 15)))
      _log.AddText($"DomainAccessTimeout: {domainTimeout.TotalSeconds} seconds", True, "Load")
      If domainTimeout > TimeSpan.FromSeconds(120) Then
        _log.AddText("Limiting DomainAccessTimeout to 120 seconds", True, "Load")
        domainTimeout = TimeSpan.FromSeconds(120)
      End If
    Catch ex As Exception
      domainTimeout = TimeSpan.FromSeconds(15)
      _log.AddText($"DomainAccessTimeout: Not Set. Using default value {domainTimeout.TotalSeconds} seconds", True, "Load")
    End Try

    ' ExternalAccessServerAddress
    Dim externalAddress As String
    Try
      ' The address is not validated; on failure it becomes an empty string rather than Nothing.
      externalAddress = CStr(reg.GetValue("ExternalAccessServerAddress", RegistryValueKind.String, ""))
      _log.AddText($"ExternalAccessServerAddress: {externalAddress}", True, "Load")
    Catch ex As Exception
      externalAddress = String.Empty
      _log.AddText($"ExternalAccessServerAddress: Not Set. Using default value {externalAddress}", True, "Load")
    End Try

    ' Set registry policy
    _FenrirexServerNames = serverNames
    _FenrirexServerPort = serverPort
    _FenrirexServerDisableSsl = disableSsl
    _FenrirexServerRefreshTime = refreshTime
    _FenrirexServerAccessTimeout = accessTimeout
    _ExternalAccessServerTimeout = externalTimeout
    _OfflineAccessTimeout = offlineTimeout
    _DomainAccessTimeout = domainTimeout
    _ExternalAccessServerAddress = externalAddress
    _log.AddText("Policy loaded.", True, "Load")
  End Sub


End Class

Public Class CloudConnectionPoint
  Private Const LogfileName As String = "FenrirexCloudConnectionPoint-{0}.log"
  Private Shared _log As Logfile

  Public Enum Location
    None
    Africa
    AsiaPac
    Europe
    UK
    MiddleEast
    NorthAmerica
    SouthAmerica
    Custom
  End Enum
  ''' <summary>
  ''' Display names indexed like Location, from None at 0 to Custom at 8, so the entries must stay
  ''' in step with the enum order.
  ''' </summary>
  Public Shared ReadOnly LocationNames() As String = New String() {"None", "Africa", "Asia Pacific", "Europe", "United Kingdom", "Middle East", "North America", "South America", "Custom"}
  ''' <summary>
  ''' Each template holds a {n} placeholder whose number gives the subdomain count; GetCcpProxyHost
  ''' swaps it for a zero-padded number, e.g. {16} becomes 01 to 16, and GetCcpLocation matches
  ''' against these exact strings.
  ''' </summary>
  Public Const ccpAfrica As String = "africa{16}.ccp.fenrirex.com"
  Public Const ccpAsiaPac As String = "asiapac{16}.ccp.fenrirex.com"
  Public Const ccpEurope As String = "europe{16}.ccp.fenrirex.com"
  Public Const ccpUK As String = "uk{16}.ccp.fenrirex.com"
  Public Const ccpMiddleEast As String = "middleeast{16}.ccp.fenrirex.com"
  Public Const ccpNorthAmerica As String = "northamerica{16}.ccp.fenrirex.com"
  Public Const ccpSouthAmerica As String = "southamerica{16}.ccp.fenrirex.com"

  Shared Sub New()
    InitialiseLog()
    ' Runs after InitialiseLog, so _log is set here; if InitialiseLog threw, these lines are never
    ' reached.
    _log.AddHeader1("New CloudConnectionPointManager")
    _log.AddLineBlank()

  End Sub
  ''' <summary>
  ''' Custom maps to the literal "Custom", which has no braces, so GetCcpProxyHost returns it
  ''' unchanged; None and any other value give an empty string.
  ''' </summary>
  Public Shared Function GetCcpDns(loc As Location) As String
    Select Case loc
      Case Location.Africa : Return ccpAfrica
      Case Location.AsiaPac : Return ccpAsiaPac
      Case Location.Europe : Return ccpEurope
      Case Location.UK : Return ccpUK
      Case Location.MiddleEast : Return ccpMiddleEast
      Case Location.NorthAmerica : Return ccpNorthAmerica
      Case Location.SouthAmerica : Return ccpSouthAmerica
      Case Location.Custom : Return "Custom"
      Case Else : Return String.Empty
    End Select
  End Function
  ''' <summary>
  ''' Inverse of GetCcpDns: Nothing or empty gives None, an exact template match gives its region,
  ''' and any other string, "Custom" included, gives Custom, so GetCcpLocation(GetCcpDns(x)) returns
  ''' x for every member.
  ''' </summary>
  Public Shared Function GetCcpLocation(ccpDns As String) As Location
    Select Case ccpDns
      Case "", Nothing : Return Location.None
      Case ccpAfrica : Return Location.Africa
      Case ccpAsiaPac : Return Location.AsiaPac
      Case ccpEurope : Return Location.Europe
      Case ccpUK : Return Location.UK
      Case ccpMiddleEast : Return Location.MiddleEast
      Case ccpNorthAmerica : Return Location.NorthAmerica
      Case ccpSouthAmerica : Return Location.SouthAmerica
      Case Else : Return Location.Custom
    End Select
  End Function

  ''' <summary>
  ''' The result is CloudConnectionPoint from the global settings of Singleton.Instance, not a value
  ''' read from device; a Nothing device still throws ArgumentNullException first.
  ''' </summary>
  Public Shared Function GetDeviceCcp(device As Device) As String
    If device Is Nothing Then Throw New ArgumentNullException("device", "No device object was provided")

    Dim gs As GlobalSettings = Singleton.Instance.GetGlobalSettings
    Return gs.CloudConnectionPoint
  End Function

  ''' <summary>
  ''' Resolves the template and hands it to the string overload, whose rules on missing braces and
  ''' empty message IDs apply here too.
  ''' </summary>
  Public Shared Function GetCcpProxyHost(messageId As String, device As Device) As String
    ' Get the appropriate cloud connection point (CCP) for the device
    Dim ccp As String = GetDeviceCcp(device)

    ' Get the CCP subdomain proxy host for the given message ID
    Dim ccpProxyHost As String = GetCcpProxyHost(messageId, ccp)

    ' Return
    Return ccpProxyHost
  End Function
  ''' <summary>
  ''' Returns ccp unchanged unless it has braces around a parseable number; a Nothing ccp makes
  ''' IndexOf throw.
  ''' </summary>
  Public Shared Function GetCcpProxyHost(messageId As String, ccp As String) As String
    ' DELTACONNECT-3355 - Implement dynamic cloud connection point (CCP)
    ' Description: Determine subdomain proxy host from message ID
    ' eg ccp = "asiapac{16}.ccp.fenrirex.com"
    '    messageId = "3d07fc13-dda1-466b-bb33-733a15ea7a14"
    '    ccpProxyHost = "asiapac16.ccp.fenrirex.com"
    '    Where hash = 0xFF (255), hashCode = 254, intervalLength = 16, intervalBucket = 16

    ' Extract segment length
    Dim leftPos As Integer = ccp.IndexOf("{"c) + 1
    ' leftPos is one past "{", so it is 0 when there is no "{"; the check below also needs "}"
    ' after it, e.g. "a}b{2" and "{}" are left unchanged.
    Dim rightPos As Integer = ccp.IndexOf("}"c)

    ' Initialise ccp host as unchanged ccp, to be returned as a default fall back
    Dim ccpProxyHost As String = ccp

    ' Calculate ccp proxy host from message ID
    If leftPos > 0 AndAlso rightPos > -1 AndAlso rightPos > leftPos Then

      ' Extract segment length between curly braces eg 16 from "asiapac{16}.ccp.fenrirex.com"
      Dim segmentLength As Integer = rightPos - leftPos
      ' segmentLength counts the characters between the braces and drives padding, while
      ' segmentLengthValue is the number of subdomains; for {16} they are 2 and 16.
      Dim segmentLengthString As String = ccp.Substring(leftPos, segmentLength)
      Dim segmentLengthValue As Integer = 0

      If Integer.TryParse(segmentLengthString, segmentLengthValue) Then

        Dim segmentNumberString As String ' 1 to segmentLengthValue - padded with "0"

        If (String.IsNullOrEmpty(messageId)) Then
          ' With no message ID the first subdomain is chosen, padded to the placeholder's width,
          ' e.g. "01" for {16}.
          segmentNumberString = $"{New String("0"c, segmentLength - 1)}1"
        Else
          ' Get hash code (integer 0 to 255) from message ID
          Dim hashCode As Byte = SymmetricCrypto.GetHashBytes(messageId)(0)
          ' Folding 255 onto 254 keeps hashCode + 1 no higher than 255 in the bucket formula
          ' below.
          If hashCode = &HFF Then hashCode = &HFE

          ' Calculate segment number (1 to segmentLengthValue)
          Dim intervalLength As Integer = 256 \ segmentLengthValue
          ' With 16 subdomains intervalLength is 16; hashCode 100 gives (100 + 1) \ 16 = 6, plus 1
          ' is bucket 7; hashCodes 0 and 14 both give bucket 1, while 15 gives bucket 2.
          Dim intervalBucket As Integer = (hashCode + 1) \ intervalLength + 1
          ' Clamps the top, e.g. with {10} intervalLength is 25 and hashCode 254 gives 255 \ 25 +
          ' 1 = 11, cut back to 10.
          If intervalBucket > segmentLengthValue Then intervalBucket = segmentLengthValue

          ' Get segment number string (padded eg 01 to segmentLengthValue)
          Dim padLength As Integer = 0
          ' Padding covers only two- and three-digit placeholders: bucket 7 becomes 07 for {16}
          ' and 007 for {100}; wider placeholders get no padding.
          If segmentLength = 2 AndAlso intervalBucket < 10 Then padLength = 1
          If segmentLength = 3 AndAlso intervalBucket < 10 Then padLength = 2
          ' Three-digit placeholders pad buckets 10 to 99 with one zero, e.g. 42 becomes 042.
          If (segmentLength = 3 AndAlso intervalBucket > 9) And intervalBucket < 100 Then padLength = 1
          segmentNumberString = $"{New String("0"c, padLength)}{intervalBucket}"

        End If

        ' Convert ccp to ccp host - selects subdomain in the range 1 to segmentLengthValue based on message ID
        ccpProxyHost = $"{ccp.Substring(0, leftPos - 1)}{segmentNumberString}{ccp.Substring(rightPos + 1)}"
      End If
    End If

    ' Return
    Return ccpProxyHost
  End Function

#Region " Methods - Private "
  ''' <summary>
  ''' Registers the FenrirexCore source under Application if missing, then opens the log only while
  ''' _log is still Nothing. A failure is written to the event log with id 4305 and rethrown wrapped
  ''' in ApplicationException. Because the shared constructor calls this, callers see a
  ''' TypeInitializationException.
  ''' </summary>
  Private Shared Sub InitialiseLog()
    Try
      If Not EventLog.SourceExists(EventLogs.FenrirexCore) Then EventLog.CreateEventSource(EventLogs.FenrirexCore, "Application")
      If _log Is Nothing Then
        _log = Singleton.Instance.GetLogfile(LogfileName, False)
        _log.AddHeader1("Fenrirex Cloud Connection Point Manager Log")
        _log.AddText($"   LoggingFolder    : {_log.LogFilePath}", True, "InitialiseLog")
        _log.AddLineBlank()
      End If
    Catch ex As Exception
      EventLog.WriteEntry(EventLogs.FenrirexCore, $"An unexpected error occurred initialising the CloudConnectionPoint log file.{vbNewLine}{ex.Message}", EventLogEntryType.Error, 4305)
      Throw New ApplicationException("An unexpected error occurred initialising the cloud connection point log file.", ex)
    End Try
  End Sub
#End Region



End Class

#Region " EventLogs "
''' <summary>
''' Event log source names. InitialiseLog registers FenrirexCore under the Application log, so
''' renaming one changes which source entries are written under.
''' </summary>
Public Class EventLogs
  ''' <summary>
  ''' Shared ReadOnly rather than Const, so callers read these strings at run time instead of
  ''' holding compiled-in copies.
  ''' </summary>
  Public Shared ReadOnly FenrirexAD As String = "Fenrirex AD"
  Public Shared ReadOnly FenrirexCore As String = "Fenrirex Server Core"
  Public Shared ReadOnly FenrirexMMC As String = "Fenrirex MMC"
  Public Shared ReadOnly FenrirexSSP As String = "Fenrirex SSP"
  Public Shared ReadOnly FenrirexWebServiceAPI As String = "Fenrirex Web Service API"
  Public Shared ReadOnly FenrirexWMP As String = "Fenrirex Web Management Portal"
  Public Shared ReadOnly FenrirexRADIUS As String = "Fenrirex RADIUS"
  Public Shared ReadOnly FenrirexDCAService As String = "BrataTix Domain Controller Agent Service"
  Public Shared ReadOnly FenrirexServerService As String = "BrataTix Authentication Server Service"
  Public Shared ReadOnly FenrirexServerReportingService As String = "BrataTix Authentication Server Reporting Service"
  Public Shared ReadOnly FenrirexPasswordSecurity As String = "Fenrirex Password Security"
  Public Shared ReadOnly FenrirexCredentialProvider As String = "Fenrirex Credential Provider"
  Public Shared ReadOnly FenrirexIdentityServer As String = "Fenrirex Identity Server"
  Public Shared ReadOnly FenrirexRestApi As String = "Fenrirex Rest Api"

  ''' <summary>The event ids the directory connection writes under FenrirexAD.</summary>
  Public Class Events
    Public Enum Use
      UserCoreDeleted = 1570
      ADfenrirexGlobalSettingsSaveSuccessful1 = 1571
      ADfenrirexGlobalsSpecificDCcanNolongerbeFound = 2570
      UserCoreDeleteFail = 3570
      ADfenrirexGlobalsUnableToSave = 3571
      ADfenrirexGlobalSettingsSaveProtectedXMLFail1 = 3572
      ADfenrirexGlobalSettingsSaveFailedtoSaveProtectedXML = 3573
    End Enum
  End Class

End Class
#End Region

#Region " DirectoryGroups "
''' <summary>
''' A structure with no instance members; it only carries these three Shared ReadOnly name strings.
''' </summary>
Public Structure DirectoryGroups
  Public Shared ReadOnly Administrators As String = "BrataTix Authentication Server Administrators"
  Public Shared ReadOnly Operators As String = "BrataTix Authentication Server Operators"
  Public Shared ReadOnly Servers As String = "BrataTix Authentication Servers"
End Structure
#End Region

#Region " Authentication Token "
''' <summary>
''' The constants are compiled into callers; ToList builds a new list on each call, so a caller may
''' change the returned list without affecting others.
''' </summary>
Public Class StandardOptionalScopes

  Public Const Profile As String = "profile"
  Public Const Email As String = "email"
  Public Const Phone As String = "phone"

  Public Shared Function ToList() As List(Of String)
    Return New List(Of String) From {Profile, Email, Phone}
  End Function
End Class
''' <summary>
''' Same shape as StandardOptionalScopes: each ToList call returns a fresh two-item list of the
''' custom scope strings.
''' </summary>
Public Class CustomScopes

  Public Const RestApi As String = "rest_api"
  Public Const RestApiExternal As String = "rest_api_external"

  Public Shared Function ToList() As List(Of String)
    Return New List(Of String) From {RestApi, RestApiExternal}
  End Function
End Class



#End Region
