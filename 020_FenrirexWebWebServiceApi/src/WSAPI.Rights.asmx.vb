' Decides whether the caller of the web service API may proceed, and sets response statuses
' through ReturnHTTPStatusCode, which also completes the request. The role checks start from
' GetCurrentIdentity, which swaps the local system account for the machine's own account. They
' then ask the shared connection from Singleton.Instance whether that identity belongs to a role,
' and a missing identity or any exception yields False. CurrentUserRights instead compares the
' caller's name, from GetCurrentIdentityName, with a given account in plain and NetBIOS-domain
' form. Refusals can be written to the event log as warnings, and failures during a check as
' errors.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Security.Principal
Imports System.Web.HttpContext
Imports Fenrirex.Core
Imports Fenrirex.PasswordSecurity

Partial Public Class WSAPI
  Inherits System.Web.Services.WebService

#Region "http response codes"

  ''' <summary>
  ''' Logs the code, sets the status on the current response and completes the request. Each
  ''' step has its own Try, so one failing step does not stop the next.
  ''' </summary>
  Private Shared Sub ReturnHTTPStatusCode(ByVal code As Integer, ByVal descriptionSuffix As String)

    ' The code is logged as passed in, before any remapping, so a call with 302 logs "HTTP 302 -
    ' ..." while the response carries 501.
    _log.AddText(String.Format("HTTP {0} - {1}", code, descriptionSuffix), True)
    _log.AddLineBlank()

    Dim descriptiontext As String

    Select Case code
      Case 200
        descriptiontext = "OK"
      Case 400
        descriptiontext = "Bad Request"
      Case 401
        descriptiontext = "Unauthorized"
      Case 403
        descriptiontext = "Forbidden"
      Case 404
        descriptiontext = "Not Found"
      Case 405
        descriptiontext = "Method Not Allowed"
      Case 408
        descriptiontext = "Request Timeout"
      Case 500
        descriptiontext = "Internal Server Error"
      Case 503
        descriptiontext = "Service Unavailable"
      ' Any code not listed above, such as 302 or 502, becomes 501 Not Implemented, so the
      ' response only ever carries one of these ten statuses.
      Case Else
        code = 501
        descriptiontext = "Not Implemented"
    End Select

    Try
      Current.Response.StatusCode = code
      Current.Response.StatusDescription = descriptiontext
    Catch ex As Exception

    End Try

    ' The request is completed rather than ended by Response.End: Mono's ASP.NET lets that
    ' ThreadAbortException escape into the FastCGI server, which then loses the answer. Every
    ' caller returns right after this call; its empty result is the body (Mono would announce the
    ' length of a suppressed body and send none).
    Try
      Current.ApplicationInstance.CompleteRequest()
    Catch ex As Exception

    End Try

  End Sub

#End Region

  ''' <summary>
  ''' Returns True only when the resolved caller identity is in the EnterpriseDomainControllers
  ''' role. A missing identity returns False without any event log entry. logevent only decides
  ''' whether a negative answer is written as warning 2651. An exception is always written as error
  ''' 3651 and also yields False. The answer is held in isOperator even though it reflects this
  ''' role.
  ''' </summary>
  Private Shared Function EnterpriseDomainControllerRights(Optional ByVal logevent As Boolean = False) As Boolean

    _log.AddHeader2("EnterpriseDomainControllerRights")
    _log.AddText("Received Values              logevent: " & logevent.ToString(), True)

    Dim id As IIdentity = GetCurrentIdentity()

    If (id Is Nothing) Then
      _log.AddText("Returning False", True)
      _log.AddLineBlank()
      Return False
    End If

    Dim isOperator As Boolean
    Try
      Dim conn As AbstractConnection = Singleton.Instance.Connection
      _log.AddText("Calling IsIdentityInRole", True)
      isOperator = conn.IsIdentityInRole(Roles.EnterpriseDomainControllers, id)
      If (Not (isOperator) And logevent) Then
        EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} is not an Enterprise Domain Controller and cannot access the Web Service API.", id.Name), EventLogEntryType.Warning, 2651)
      End If
    Catch ex As Exception
      EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred verifying roles for the identity {0}.{1}{2}", id.Name, ControlChars.NewLine, ex.Message), EventLogEntryType.[Error], 3651)
      _log.AddText(String.Format("An error occurred verifying roles for the identity {0}. {1}", id.Name, ex), True)
      isOperator = False
    End Try

    _log.AddText(String.Format("Returning {0}", isOperator), True)
    _log.AddLineBlank()

    Return isOperator

  End Function

  ''' <summary>
  ''' Same pattern as EnterpriseDomainControllerRights, but for the Administrator role.
  ''' </summary>
  Private Shared Function AdminRights(Optional ByVal logevent As Boolean = False) As Boolean

    _log.AddHeader2("AdminRights")
    _log.AddText("Received Values              logevent: " & logevent.ToString(), True)

    Dim id As IIdentity = GetCurrentIdentity()
    If (id Is Nothing) Then
      _log.AddText("Returning False", True)
      _log.AddLineBlank()
      Return False
    End If
    _log.AddText(String.Format("identity: {0}", id.Name), True)

    Dim isAdmin As Boolean

    ' Unlike EnterpriseDomainControllerRights, the result is returned from inside the Try, so the
    ' success and failure paths each do their own logging. The event ids are 2669 for a refusal
    ' and 3669 for an error.
    Try
      Dim conn As AbstractConnection = Singleton.Instance.Connection
      _log.AddText("Calling IsIdentityInRole", True)
      isAdmin = conn.IsIdentityInRole(Roles.Administrators, id)
      If (Not (isAdmin) And logevent) Then
        EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} is not an authorised Administrator and cannot access the Web Service API.", id.Name), EventLogEntryType.Warning, 2669)
      End If
      _log.AddText(String.Format("isAdmin: {0}", isAdmin), True)
      _log.AddLineBlank()
      Return isAdmin
    Catch ex As Exception
      EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred verifying roles for the identity {0}.{1}{2}", id.Name, ControlChars.NewLine, ex.Message), EventLogEntryType.[Error], 3669)
      _log.AddText(String.Format("An error occurred verifying roles for the identity {0}. {1}", id.Name, ex), True)
      _log.AddText("Returning False", True)
      _log.AddLineBlank()
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Checks the Operators role the same way as AdminRights. Warning 2670 is written for a refused
  ''' identity when logevent is True, and error 3670 when the role lookup throws.
  ''' </summary>
  Private Shared Function OperatorRights(Optional ByVal logevent As Boolean = False) As Boolean

    _log.AddHeader2("OperatorRights")
    _log.AddText("Received Values              logevent: " & logevent.ToString(), True)

    Dim id As IIdentity = GetCurrentIdentity()
    If (id Is Nothing) Then
      _log.AddText("Returning False", True)
      _log.AddLineBlank()
      Return False
    End If
    _log.AddText(String.Format("identity: {0}", id.Name), True)

    Dim isOperator As Boolean
    Try
      Dim conn As AbstractConnection = Singleton.Instance.Connection
      _log.AddText("Calling IsIdentityInRole", True)
      isOperator = conn.IsIdentityInRole(Roles.Operators, id)
      If (Not (isOperator) And logevent) Then
        EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} is not an authorised Operator and cannot access the Web Service API.", id.Name), EventLogEntryType.Warning, 2670)
      End If
      _log.AddText(String.Format("isOperator: {0}", isOperator), True)
      _log.AddLineBlank()
      Return isOperator
    Catch ex As Exception
      EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred verifying roles for the identity {0}.{1}{2}", id.Name, ControlChars.NewLine, ex.Message), EventLogEntryType.[Error], 3670)
      _log.AddText(String.Format("An error occurred verifying roles for the identity {0}. {1}", id.Name, ex), True)
      _log.AddText("Returning False", True)
      _log.AddLineBlank()
      Return False
    End Try

  End Function

  ''' <summary>
  ''' True when the identity is in Administrators or Operators. The Operators query runs only when
  ''' the Administrators query answered False, so an administrator costs one lookup. An exception
  ''' from either query makes the whole check False. Warning 2667 is written only when both roles
  ''' were refused and logevent is True.
  ''' </summary>
  Private Shared Function AdminOrOperatorRights(Optional ByVal logevent As Boolean = False) As Boolean

    _log.AddHeader2("AdminOrOperatorRights")

    Dim id As IIdentity = GetCurrentIdentity()
    If (id Is Nothing) Then
      _log.AddText("Returning False", True)
      _log.AddLineBlank()
      Return False
    End If
    _log.AddText(String.Format("identity: {0}", id.Name), True)

    Try
      Dim conn As AbstractConnection = Singleton.Instance.Connection
      Dim isAdminOROperator As Boolean

      isAdminOROperator = conn.IsIdentityInRole(Roles.Administrators, id)
      _log.AddText(String.Format("isAdminOROperator: {0}", isAdminOROperator), True)
      If Not isAdminOROperator Then
        isAdminOROperator = conn.IsIdentityInRole(Roles.Operators, id)
        _log.AddText(String.Format("isAdminOROperator: {0}", isAdminOROperator), True)
      End If

      If (Not (isAdminOROperator) And logevent) Then
        EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} is not an authorised Administrator or Operator and cannot access the Web Service API.", id.Name), EventLogEntryType.Warning, 2667)
      End If
      _log.AddText(String.Format("Returning {0}", isAdminOROperator), True)
      _log.AddLineBlank()
      Return isAdminOROperator
    Catch ex As Exception
      EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred verifying roles for the identity {0}.{1}{2}", id.Name, ControlChars.NewLine, ex.Message), EventLogEntryType.[Error], 3667)
      _log.AddText(String.Format("Error: {0}", ex), True)
      _log.AddLineBlank()
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Returns the identity used for role checks. A request authenticated as NT AUTHORITY\SYSTEM,
  ''' compared without regard to case, is replaced by a WindowsIdentity built from the computer
  ''' account name, the NetBIOS name plus "$" (HOST1 gives "HOST1$"). If that identity cannot be
  ''' created, the result is Nothing, which each role check above treats as no rights. Any other
  ''' identity is returned unchanged.
  ''' </summary>
  Private Shared Function GetCurrentIdentity() As IIdentity

    _log.AddHeader2("GetCurrentIdentity")

    Dim id As IIdentity = Current.User.Identity

    If id.Name.ToUpper = "NT AUTHORITY\SYSTEM" Then

      _log.AddText("Local System Authentication found: NT AUTHORITY\SYSTEM", True)

      Dim computerAccountName As String = String.Format("{0}$", ActiveDirectoryTools.GetComputerNetBiosName())
      _log.AddText(String.Format("computerAccountName: {0}", computerAccountName), True)

      Dim wi As WindowsIdentity
      Try
        _log.AddText(String.Format("Creating new Windows identity for {0} using {1}", id.Name, computerAccountName), True)
        wi = New WindowsIdentity(computerAccountName)
      Catch ex As Exception
        _log.AddText(String.Format("Error creating WindowsIdentity: {0}", ex), True)
        _log.AddLineBlank()
        Return Nothing
      End Try

      _log.AddText(String.Format("Returning Windows identity: {0}", wi.Name), True)
      _log.AddLineBlank()
      Return wi

    Else

      ' This section is typically used when accessing the api via IIS. Impersonation will likely need to be setup.

      _log.AddText(String.Format("Returning IIS identity: {0}", id.Name), True)
      _log.AddLineBlank()
      Return Current.User.Identity

    End If

  End Function

  ''' <summary>
  ''' Returns the caller's name for account comparisons, adding a domain when the caller is the
  ''' local system. For a computer HOST1 whose DNS domain maps to NetBIOS domain CORP, the result is
  ''' "CORP\HOST1$". A missing user or any exception, including one from the domain lookup, gives an
  ''' empty string.
  ''' </summary>
  Private Shared Function GetCurrentIdentityName() As String
    Try
      If (Current.User Is Nothing) Then
        Return String.Empty
      End If
      Dim name As String = Current.User.Identity.Name
      If (name.ToUpper = "NT AUTHORITY\SYSTEM") Then
        name = String.Format("{0}\{1}$", Singleton.Instance.GetDomainControllerManager.GetNetBiosDomainNameFromDNS(ActiveDirectoryTools.GetComputerDnsDomainName()), ActiveDirectoryTools.GetComputerNetBiosName())
      End If
      Return name
    Catch ex As Exception
      Return String.Empty
    End Try
  End Function

  ''' <summary>
  ''' Decides whether the caller may act for accountName by comparing names only, with no role
  ''' lookup. It first tries the names as given, then the directory account rewritten as NetBIOS
  ''' domain\account, and last a match on the part after the backslash. All comparisons ignore case.
  ''' </summary>
  Private Function CurrentUserRights(ByVal accountName As String) As Boolean

    Dim result As Boolean

    _log.AddHeader2("CurrentUserRights")
    _log.AddText("Received Values           accountName: " & accountName, True)

    Dim idName As String = GetCurrentIdentityName()
    ' An empty name is replaced by a placeholder so the log and the refusal warning still name the
    ' caller. The comparisons below then run against that placeholder.
    If String.IsNullOrEmpty(idName) Then
      idName = "{Anonymous}"
    End If
    _log.AddText(String.Format("idName: {0}", idName), True)

    'Look for exact match 1 of 2
    If idName.ToLower = accountName.ToLower Then
      _log.AddText("Name match found.", True)
      result = True
    Else

      _log.AddText("Exact match not found.", True)

      Dim u As User = GetCoreUserBasic(accountName)
      _log.AddText(String.Format("AccountName: {0}", u.AccountName), True)
      _log.AddText(String.Format("Realm: {0}", u.Realm), True)
      _log.AddText(String.Format("Exists: {0}", u.Exists), True)

      ' The test uses ExistsAD, not the Exists value logged above. An account not found in the
      ' directory ends the check here with warning 2672, so the general refusal warning 2671 below
      ' is not written for it.
      If Not (u.ExistsAD) Then
        EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The account {0} does not exist or could not be found in the directory.", accountName), EventLogEntryType.Warning, 2672)
        _log.AddText("Returning False", True)
        _log.AddLineBlank()
        Return False
      End If

      _log.AddText("Getting domain controller manager", True)
      Dim domainControllerManager As DomainControllerManager = Singleton.Instance.GetDomainControllerManager()
      _log.AddText(String.Format("domainControllerManager.Online: {0}", domainControllerManager.Online), True)
      ' The manager is reset when it reports being offline, before it is asked to turn the user's
      ' DNS realm into a NetBIOS domain name.
      If Not domainControllerManager.Online Then
        _log.AddText("Calling Reset()", True)
        domainControllerManager.Reset()
      End If

      _log.AddText("Calling GetNetBiosDomainNameFromDNS", True)
      Dim netBIOSdomainUser As String = String.Format("{0}\{1}", domainControllerManager.GetNetBiosDomainNameFromDNS(u.Realm), u.AccountName)
      ' Two comparisons follow: the full name, then, only when the user has no realm, a fallback
      ' on the part of idName after its first backslash. For example, "CORP\jdoe" becomes "\JDOE",
      ' which matches only if netBIOSdomainUser has an empty domain part. With more than one
      ' backslash, only the second segment is used, so "A\B\C" gives "\B".
      _log.AddText(String.Format("netBIOSdomainUser: {0}", netBIOSdomainUser), True)

      'Look for exact match 2 of 2
      If idName.ToLower = netBIOSdomainUser.ToLower Then
        result = True
      ElseIf (String.IsNullOrEmpty(u.Realm)) AndAlso (idName.Contains("\")) AndAlso String.Format("\{0}", idName.Split("\"c)(1)).ToUpper = netBIOSdomainUser.ToUpper Then
        'Look for a less qualified match.
        result = True
      End If

    End If

    ' Each refusal that reaches this point is recorded as warning 2671, whichever comparison
    ' failed. Unlike the role checks, there is no switch to suppress it.
    If Not result Then
      EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} is not authorised to access the Web Service API for the account {1}.", idName, accountName), EventLogEntryType.Warning, 2671)
    End If

    _log.AddText(String.Format("Returning {0}", result), True)
    _log.AddLineBlank()

    Return result

  End Function

End Class
