' Exposes SOAP web methods that let an authenticated administrator create, rename and delete user
' accounts and realms, and list or check domains and realms. Each method follows the same
' sequence. InitialiseLog opens a fresh _log section headed with the method name and the inputs
' are logged. VerifyNetworkConnection must then pass, and the caller must be authenticated and
' pass AdminRights(False) before any work starts. The work is delegated to Fenrirex.Core objects
' such as User, RealmManager and objects obtained from Singleton.Instance(). Outcomes are written
' to both _log and the event log, and failures are rethrown as SoapException faults.
Imports Fenrirex.Core
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols


Partial Public Class WSAPI
    Inherits System.Web.Services.WebService


''' <summary>
''' Deletes the user named by accountName, but only when the User from GetCoreUserBasic has ExistsAD
''' set to True. It returns a confirmation string, returns Nothing when the network or authorisation
''' checks fail, and otherwise raises a SoapException.
''' </summary>
<WebMethod()> _
Public Function DeleteUser(ByVal accountName As String) As String
    ' InitialiseLog is called first in every method here, before _log is touched, and the header
    ' precedes the input line so even rejected calls leave a trace.
    Call InitialiseLog() : _log.AddHeader1("DeleteUser")
    ' The raw input is logged before any check, so a null or empty name also appears in the log.
    _log.AddText("Received Values           accountName: " & accountName, True)

    ' The network check runs before the identity is examined, so a failed check returns Nothing
    ' without reaching the 401 or 403 paths.
    If Not VerifyNetworkConnection() Then
        Return Nothing
    End If

    ' The identity name and the authentication flag are both logged before the decision, so a
    ' refused call still shows who made it.
    _log.AddText(String.Format("Identity.Name: {0}", HttpContext.Current.User.Identity.Name), True)
    _log.AddText(String.Format("Identity.IsAuthenticated: {0}", HttpContext.Current.User.Identity.IsAuthenticated), True)
    ' Authenticated callers must also pass AdminRights(False). Anonymous callers are answered
    ' through ReturnHTTPStatusCode with 401, the HTTP Unauthorized code. Both refusal paths return
    ' Nothing instead of throwing, so no SOAP fault is raised on them.
    If HttpContext.Current.User.Identity.IsAuthenticated Then

        If Not AdminRights(False) Then
            Call ReturnHTTPStatusCode403("DeleteUser")
            ' Returning here means no user lookup happens for a caller without admin rights.
            Return Nothing
        End If

    Else
        Call ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
        Return Nothing
    End If

    _log.AddText("Authentication OK", True)

    Try
        ' ArgumentNullException is not an ApplicationException, so an empty or null name lands in
        ' the general Catch below and is reported as a server fault, not a client fault.
        If String.IsNullOrEmpty(accountName) Then Throw New ArgumentNullException("accountName", "Value cannot be empty")

        _log.AddText("Getting user", True)
        ' The result is used without a null check: if GetCoreUserBasic returned Nothing, reading
        ' ExistsAD would raise NullReferenceException, which the general Catch turns into a server
        ' fault.
        Dim user As Fenrirex.Core.User = GetCoreUserBasic(accountName)
        If user.ExistsAD Then
            _log.AddText("User ExistsAD = True", True)
            ' Delete(False) is the only step here that changes state. The audit entries after it
            ' are written only when it returns without throwing.
            user.Delete(False)
            _log.AddText(String.Format("The identity {0} deleted the user account {1}.", GetCurrentIdentityName(), accountName), True)
            ' Each outcome of this method uses its own event ID and entry type: Information on
            ' success, Warning when the user is missing, and Error on an unexpected failure.
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, "The identity " & GetCurrentIdentityName() & " deleted the user account " & accountName & ".", EventLogEntryType.Information, 1693)
            ' The blank separator line is added only on success; the error paths end the log
            ' section without it.
            _log.AddLineBlank()
            Return String.Format("User account {0} was deleted successfully.", accountName)
        Else
            _log.AddText("User Exists = False", True)
            ' The missing-user case is written as a Warning before the throw, because the
            ' ApplicationException handler below rethrows without logging anything.
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, "The identity " & GetCurrentIdentityName() & " failed to delete the user account " & accountName & " as it does not exist.", EventLogEntryType.Warning, 2672)
            ' Throwing ApplicationException routes this case to the first Catch, which passes the
            ' message on unchanged as a client fault.
            Throw New ApplicationException("An error occurred calling DeleteUser. User account " & accountName & " could not be deleted as it does not exist.")
        End If

    Catch exAppError As ApplicationException
        ' Only the message is forwarded. This SoapException is not caught by the sibling Catch
        ' below, because Visual Basic does not pass an exception from one Catch block to another
        ' of the same Try.
        Throw New SoapException(exAppError.Message, SoapException.ClientFaultCode)

    Catch ex As Exception
        ' For unexpected failures, the text log gets the whole exception through String.Format,
        ' which includes the type and stack trace, while the event log gets only ex.Message.
        _log.AddText("An error occurred while the identity " & GetCurrentIdentityName() & " attempted to delete the user account " & accountName & "." & vbNewLine & String.Format("Error: {0}", ex), True)
        EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, "An error occurred while the identity " & GetCurrentIdentityName() & " attempted to delete the user account " & accountName & "." & vbNewLine & "Error: " & ex.Message, EventLogEntryType.Error, 3693)
        ' Unlike every other Catch in this class, this handler reports unexpected errors with
        ' ServerFaultCode rather than ClientFaultCode.
        Throw New SoapException("An error occurred calling DeleteUser. " & ex.Message, SoapException.ServerFaultCode)
    End Try

End Function

''' <summary>
''' Returns the DNS names of the domains from the DomainControllerManager as a string array. A
''' refused call returns Nothing.
''' </summary>
<WebMethod()> _
Public Function GetDomains() As String()

    Call InitialiseLog() : _log.AddHeader1("GetDomains")

    If Not VerifyNetworkConnection() Then
        Return Nothing
    End If

    _log.AddText(String.Format("Identity.Name: {0}", HttpContext.Current.User.Identity.Name), True)
    _log.AddText(String.Format("Identity.IsAuthenticated: {0}", HttpContext.Current.User.Identity.IsAuthenticated), True)
    If HttpContext.Current.User.Identity.IsAuthenticated Then

        If Not AdminRights(False) Then
            Call ReturnHTTPStatusCode403("GetDomains")
            Return Nothing
        End If

    Else
        Call ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
        Return Nothing
    End If

    _log.AddText("Authentication OK", True)

    Try
        _log.AddText("Getting domain controller manager", True)
        ' The manager is fetched from Singleton.Instance() on every call rather than being kept on
        ' this service object.
        Dim domainControllerManager As DomainControllerManager = Singleton.Instance().GetDomainControllerManager()
        _log.AddText(String.Format("domainControllerManager.Online: {0}", domainControllerManager.Online), True)
        ' When the manager is not Online, Reset is called once and DomainDnsNames is then read
        ' without checking Online again. An exception from Reset goes to the Catch below.
        If Not domainControllerManager.Online Then
            _log.AddText("Calling Reset()", True)
            domainControllerManager.Reset()
        End If

        _log.AddText("Getting Domains in Forest", True)
        ' Count is read from this list below, so a Nothing result would raise
        ' NullReferenceException and be reported as a client fault.
        Dim domains As List(Of String) = domainControllerManager.DomainDnsNames

        _log.AddText(String.Format("The identity {0} queried the list of domains. Number found: {1}", GetCurrentIdentityName(), domains.Count), True)
        EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} queried the list of domains. Number found: {1}", GetCurrentIdentityName(), domains.Count), EventLogEntryType.Information, 1660)
        _log.AddLineBlank()
        ' ToArray copies the names into the String() the method returns. A list of three names
        ' gives a three-element array, and an empty list gives an empty array rather than Nothing.
        Return domains.ToArray()

    Catch ex As Exception
        _log.AddText(String.Format("An error occurred while the identity {0} attempted to get the domains.{1}Error: {2}", GetCurrentIdentityName(), vbNewLine, ex), True)
        EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred while the identity {0} attempted to get the list of domains.{1}Error: {2}", GetCurrentIdentityName(), vbNewLine, ex.Message), EventLogEntryType.Error, 4106)
        ' Failures from any step, including Reset, are reported with ClientFaultCode, and the
        ' message is prefixed with the method name.
        Throw New SoapException(String.Format("An error occurred calling GetDomains. {0}", ex.Message), SoapException.ClientFaultCode)
    End Try


End Function

''' <summary>
''' Lists realm names from RealmManager.GetRealms after the same network and admin checks. Unlike
''' GetDomains, there is no Singleton lookup and no Online or Reset step.
''' </summary>
<WebMethod()> _
Public Function GetRealms() As String()

    Call InitialiseLog() : _log.AddHeader1("GetRealms")

    If Not VerifyNetworkConnection() Then
        Return Nothing
    End If

    _log.AddText(String.Format("Identity.Name: {0}", HttpContext.Current.User.Identity.Name), True)
    _log.AddText(String.Format("Identity.IsAuthenticated: {0}", HttpContext.Current.User.Identity.IsAuthenticated), True)
    ' This is the same gate as in the other methods, so a refusal here returns Nothing, which the
    ' client cannot tell apart from other Nothing results by value alone.
    If HttpContext.Current.User.Identity.IsAuthenticated Then

        If Not AdminRights(False) Then
            Call ReturnHTTPStatusCode403("GetRealms")
            Return Nothing
        End If

    Else
        Call ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
        Return Nothing
    End If

    _log.AddText("Authentication OK", True)

    Try

        _log.AddText("Calling GetRealms", True)
        Dim realms As List(Of String) = RealmManager.GetRealms()
        ' The count goes into both logs. For five realms, the message ends with "Number found: 5".
        _log.AddText(String.Format("The identity {0} queried the list of Realms. Number found: {1}", GetCurrentIdentityName(), realms.Count), True)
        EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} queried the list of Realms. Number found: {1}", GetCurrentIdentityName(), realms.Count), EventLogEntryType.Information, 1667)
        _log.AddLineBlank()
        Return realms.ToArray()

    Catch ex As Exception
        _log.AddText(String.Format("An error occurred while the identity {0} attempted to get the Realms.{1}Error: {2}", GetCurrentIdentityName(), vbNewLine, ex), True)
        EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred while the identity {0} attempted to get the list of Realms.{1}Error: {2}", GetCurrentIdentityName(), vbNewLine, ex.Message), EventLogEntryType.Error, 4105)
        ' The event log receives only ex.Message, while the text log above keeps the full
        ' exception text.
        Throw New SoapException(String.Format("An error occurred calling GetRealms. {0}", ex.Message), SoapException.ClientFaultCode)
    End Try

End Function

''' <summary>
''' Reports whether the connection from Singleton.Instance() knows the given domain. Refused calls
''' return False, the same value as an unknown domain, so the return value alone cannot distinguish
''' a refusal from a domain that was not found.
''' </summary>
<WebMethod()> _
Public Function DomainExists(ByVal domain As String) As Boolean
    Call InitialiseLog() : _log.AddHeader1("DomainExists")
    _log.AddText("Received Values                domain: " & domain, True)

    If Not VerifyNetworkConnection() Then
        Return False
    End If

    _log.AddText(String.Format("Identity.Name: {0}", HttpContext.Current.User.Identity.Name), True)
    _log.AddText(String.Format("Identity.IsAuthenticated: {0}", HttpContext.Current.User.Identity.IsAuthenticated), True)
    ' On this Boolean method the refusal paths return False rather than Nothing.
    If HttpContext.Current.User.Identity.IsAuthenticated Then

        If Not AdminRights(False) Then
            Call ReturnHTTPStatusCode403("DomainExists")
            Return False
        End If

    Else
        Call ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
        Return False
    End If

    _log.AddText("Authentication OK", True)

    Try
        ' A null or empty domain throws inside the Try, so it is logged and returned as a client
        ' fault rather than as a False result.
        If String.IsNullOrEmpty(domain) Then Throw New ArgumentNullException("domain", "Value cannot be empty")

        _log.AddText("Getting Connection", True)
        ' The connection is held as AbstractConnection, so the lookup runs on whatever concrete
        ' connection the singleton supplies.
        Dim domainController As AbstractConnection = Singleton.Instance().Connection

        _log.AddText("Calling DomainsExists", True)
        Dim exists As Boolean = domainController.DomainsExists(domain)

        ' If(exists, "", "not ") inserts "not " only for a False result, so one message template
        ' covers both answers in both logs.
        _log.AddText(String.Format("The identity {0} queried the existance of the domain {1}. The domain was {2} found.", GetCurrentIdentityName(), domain, If(exists, "", "not ")), True)
        EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} queried the existance of the domain {1}. The domain was {2} found.", GetCurrentIdentityName(), domain, If(exists, "", "not ")), EventLogEntryType.Information, 1661)
        _log.AddLineBlank()
        Return exists

    Catch ex As Exception
        _log.AddText(String.Format("An error occurred while the identity {0} attempted to query the existance of the domain {1}.{2}Error: {3}", GetCurrentIdentityName(), domain, vbNewLine, ex), True)
        EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred while the identity {0} attempted to query the existance of the domain {1}.{2}Error: {3}", GetCurrentIdentityName(), domain, vbNewLine, ex.Message), EventLogEntryType.Error, 4107)
        Throw New SoapException(String.Format("An error occurred calling DomainExists. {0}", ex.Message), SoapException.ClientFaultCode)
    End Try

End Function

''' <summary>
''' Follows the same flow as DomainExists, but asks RealmManager.Exists. Refusals again return
''' False.
''' </summary>
<WebMethod()> _
Public Function RealmExists(ByVal realm As String) As Boolean
    Call InitialiseLog() : _log.AddHeader1("RealmExists")
    _log.AddText("Received Values                 realm: " & realm, True)

    If Not VerifyNetworkConnection() Then
        Return False
    End If

    _log.AddText(String.Format("Identity.Name: {0}", HttpContext.Current.User.Identity.Name), True)
    _log.AddText(String.Format("Identity.IsAuthenticated: {0}", HttpContext.Current.User.Identity.IsAuthenticated), True)
    If HttpContext.Current.User.Identity.IsAuthenticated Then

        If Not AdminRights(False) Then
            Call ReturnHTTPStatusCode403("RealmExists")
            Return False
        End If

    Else
        Call ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
        Return False
    End If

    _log.AddText("Authentication OK", True)

    Try
        ' A null or empty realm becomes a client fault through the general Catch, not a False
        ' answer.
        If String.IsNullOrEmpty(realm) Then Throw New ArgumentNullException("realm", "Value cannot be empty")

        _log.AddText("Calling Exists", True)
        ' The answer comes straight from RealmManager.Exists; this method does not alter the name
        ' first.
        Dim realmFound As Boolean = RealmManager.Exists(realm)

        _log.AddText(String.Format("The identity {0} queried the existance of the Realm {1}. The Realm was {2} found.", GetCurrentIdentityName(), realm, If(realmFound, "", "not ")), True)
        EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} queried the existance of the Realm {1}. The Realm was {2} found.", GetCurrentIdentityName(), realm, If(realmFound, "", "not ")), EventLogEntryType.Information, 1648)
        _log.AddLineBlank()
        Return realmFound

    Catch ex As Exception
        _log.AddText(String.Format("An error occurred while the identity {0} attempted to query the existance of the Realm {1}.{2}Error: {3}", GetCurrentIdentityName(), realm, vbNewLine, ex), True)
        EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred while the identity {0} attempted to query the existance of the Realm {1}.{2}Error: {3}", GetCurrentIdentityName(), realm, vbNewLine, ex.Message), EventLogEntryType.Error, 4125)
        Throw New SoapException(String.Format("An error occurred calling RealmExists. {0}", ex.Message), SoapException.ClientFaultCode)
    End Try

End Function

''' <summary>
''' Creates a realm through RealmManager.Create and returns a confirmation string. The name is
''' handed on as received, and whatever that call throws is logged and becomes a client fault.
''' </summary>
<WebMethod()> _
Public Function CreateRealm(ByVal realmName As String) As String
    Call InitialiseLog() : _log.AddHeader1("CreateRealm")
    _log.AddText("Received Values             realmName: " & realmName, True)

    If Not VerifyNetworkConnection() Then
        Return Nothing
    End If

    _log.AddText(String.Format("Identity.Name: {0}", HttpContext.Current.User.Identity.Name), True)
    _log.AddText(String.Format("Identity.IsAuthenticated: {0}", HttpContext.Current.User.Identity.IsAuthenticated), True)
    If HttpContext.Current.User.Identity.IsAuthenticated Then

        If Not AdminRights(False) Then
            Call ReturnHTTPStatusCode403("CreateRealm")
            Return Nothing
        End If

    Else
        Call ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
        Return Nothing
    End If

    _log.AddText("Authentication OK", True)

    Try
        _log.AddText("Creating Realm", True)
        ' The success entries below run only if Create returns without throwing.
        Call RealmManager.Create(realmName)
        _log.AddText(String.Format("The identity {0} created the Realm {1}.", GetCurrentIdentityName(), realmName), True)
        EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} created the Realm {1}.", GetCurrentIdentityName(), realmName), EventLogEntryType.Information, 1651)
        _log.AddLineBlank()
        Return String.Format("Realm {0} was created successfully.", realmName)

    Catch ex As Exception
        _log.AddText(String.Format("An error occurred while the identity {0} attempted to create the Realm {1}.{2}Error: {3}", GetCurrentIdentityName(), realmName, vbNewLine, ex), True)
        EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred while the identity {0} attempted to create the Realm {1}.{2}Error: {3}", GetCurrentIdentityName(), realmName, vbNewLine, ex.Message), EventLogEntryType.Error, 3649)
        ' The fault message is "An error occurred calling CreateRealm." followed by the inner
        ' exception's message.
        Throw New SoapException(String.Format("An error occurred calling CreateRealm. {0}", ex.Message), SoapException.ClientFaultCode)
    End Try

End Function


''' <summary>
''' Deletes one realm. RealmManager.Delete takes a list of names, so realmName is wrapped in a
''' one-element list.
''' </summary>
<WebMethod()> _
Public Function DeleteRealm(ByVal realmName As String) As String
    Call InitialiseLog() : _log.AddHeader1("DeleteRealm")
    _log.AddText("Received Values             realmName: " & realmName, True)

    If Not VerifyNetworkConnection() Then
        Return Nothing
    End If

    _log.AddText(String.Format("Identity.Name: {0}", HttpContext.Current.User.Identity.Name), True)
    _log.AddText(String.Format("Identity.IsAuthenticated: {0}", HttpContext.Current.User.Identity.IsAuthenticated), True)
    If HttpContext.Current.User.Identity.IsAuthenticated Then

        If Not AdminRights(False) Then
            Call ReturnHTTPStatusCode403("DeleteRealm")
            Return Nothing
        End If

    Else
        Call ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
        Return Nothing
    End If

    _log.AddText("Authentication OK", True)

    Try
        _log.AddText("Deleting Realm", True)
        ' For input "Sales", Delete receives a list whose only item is "Sales".
        Call RealmManager.Delete(New List(Of String) From {realmName})
        _log.AddText(String.Format("The identity {0} deleted the Realm {1}.", GetCurrentIdentityName(), realmName), True)
        EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} deleted the Realm {1}.", GetCurrentIdentityName(), realmName), EventLogEntryType.Information, 1650)
        _log.AddLineBlank()
        Return String.Format("Realm {0} was deleted successfully.", realmName)

    Catch ex As Exception
        _log.AddText(String.Format("An error occurred while the identity {0} attempted to deleted the Realm {1}.{2}Error: {3}", GetCurrentIdentityName(), realmName, vbNewLine, ex), True)
        EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred while the identity {0} attempted to delete the Realm {1}.{2}Error: {3}", GetCurrentIdentityName(), realmName, vbNewLine, ex.Message), EventLogEntryType.Error, 3648)
        ' Any exception from Delete, whatever its cause, becomes a client fault prefixed with the
        ' method name.
        Throw New SoapException(String.Format("An error occurred calling DeleteRealm. {0}", ex.Message), SoapException.ClientFaultCode)
    End Try

End Function


''' <summary>
''' Renames one realm. RealmManager.Rename takes a list of old names and a single new name, so the
''' old name is wrapped in a one-element list.
''' </summary>
<WebMethod()> _
Public Function RenameRealm(ByVal oldRealmName As String, ByVal newRealmName As String) As String
    Call InitialiseLog() : _log.AddHeader1("RenameRealm")
    _log.AddText("Received Values          oldRealmName: " & oldRealmName, True)
    _log.AddText("                         newRealmName: " & newRealmName, True)

    If Not VerifyNetworkConnection() Then
        Return Nothing
    End If

    _log.AddText(String.Format("Identity.Name: {0}", HttpContext.Current.User.Identity.Name), True)
    _log.AddText(String.Format("Identity.IsAuthenticated: {0}", HttpContext.Current.User.Identity.IsAuthenticated), True)
    If HttpContext.Current.User.Identity.IsAuthenticated Then

        If Not AdminRights(False) Then
            Call ReturnHTTPStatusCode403("RenameRealm")
            Return Nothing
        End If

    Else
        Call ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
        Return Nothing
    End If

    _log.AddText("Authentication OK", True)

    Try
        _log.AddText("Renaming Realm", True)
        ' Both names are passed as received. The success lines below are reached only if Rename
        ' does not throw.
        Call RealmManager.Rename(New List(Of String) From {oldRealmName}, newRealmName)
        _log.AddText(String.Format("The identity {0} renamed the Realm {1} to {2}.", GetCurrentIdentityName(), oldRealmName, newRealmName), True)
        EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} renamed the Realm {1} to {2}.", GetCurrentIdentityName(), oldRealmName, newRealmName), EventLogEntryType.Information, 1649)
        _log.AddLineBlank()
        ' The reply echoes both names: old "A" and new "B" give "Realm A was renamed to B
        ' successfully."
        Return String.Format("Realm {0} was renamed to {1} successfully.", oldRealmName, newRealmName)

    Catch ex As Exception
        _log.AddText(String.Format("An error occurred while the identity {0} attempted to rename the Realm {1} to {2}.{3}Error: {4}", GetCurrentIdentityName(), oldRealmName, newRealmName, vbNewLine, ex), True)
        EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred while the identity {0} attempted to rename the Realm {1} to {2}.{3}Error: {4}", GetCurrentIdentityName(), oldRealmName, newRealmName, vbNewLine, ex.Message), EventLogEntryType.Error, 3647)
        Throw New SoapException(String.Format("An error occurred calling RenameRealm. {0}", ex.Message), SoapException.ClientFaultCode)
    End Try

End Function


''' <summary>
''' Renames a user by looking it up with GetCoreUserBasic and calling Rename on the result in one
''' expression. Both names are passed on as received, and a failed lookup or rename surfaces as a
''' client fault.
''' </summary>
<WebMethod()> _
Public Function RenameUser(ByVal oldAccountName As String, ByVal newAccountName As String) As String
    Call InitialiseLog() : _log.AddHeader1("RenameUser")
    _log.AddText("Received Values        oldAccountName: " & oldAccountName, True)
    _log.AddText("                       newAccountName: " & newAccountName, True)

    If Not VerifyNetworkConnection() Then
        Return Nothing
    End If

    _log.AddText(String.Format("Identity.Name: {0}", HttpContext.Current.User.Identity.Name), True)
    _log.AddText(String.Format("Identity.IsAuthenticated: {0}", HttpContext.Current.User.Identity.IsAuthenticated), True)
    If HttpContext.Current.User.Identity.IsAuthenticated Then

        If Not AdminRights(False) Then
            Call ReturnHTTPStatusCode403("RenameUser")
            Return Nothing
        End If

    Else
        Call ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
        Return Nothing
    End If

    _log.AddText("Authentication OK", True)

    Try
        _log.AddText("Renaming User", True)
        ' There is no ExistsAD test here, unlike DeleteUser, so an unknown account is handled by
        ' whatever GetCoreUserBasic and Rename do. A Nothing result would raise
        ' NullReferenceException, which is caught below.
        GetCoreUserBasic(oldAccountName).Rename(newAccountName)
        _log.AddText(String.Format("The identity {0} renamed the User {1} to {2}.", GetCurrentIdentityName(), oldAccountName, newAccountName), True)
        EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} renamed the User {1} to {2}.", GetCurrentIdentityName(), oldAccountName, newAccountName), EventLogEntryType.Information, 1647)
        _log.AddLineBlank()
        Return String.Format("User {0} was renamed to {1} successfully.", oldAccountName, newAccountName)

    Catch ex As Exception
        _log.AddText(String.Format("An error occurred while the identity {0} attempted to rename the User {1} to {2}.{3}Error: {4}", GetCurrentIdentityName(), oldAccountName, newAccountName, vbNewLine, ex), True)
        EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred while the identity {0} attempted to rename the User {1} to {2}.{3}Error: {4}", GetCurrentIdentityName(), oldAccountName, newAccountName, vbNewLine, ex.Message), EventLogEntryType.Error, 3646)
        ' The fault carries only ex.Message; the full exception text is kept in the text log
        ' written just above.
        Throw New SoapException(String.Format("An error occurred calling RenameUser. {0}", ex.Message), SoapException.ClientFaultCode)
    End Try

End Function

''' <summary>
''' Builds a new User for accountName, enables it with a validity window that runs from now to a
''' fixed far-future end date, and calls Create. It returns a confirmation string or raises a client
''' fault.
''' </summary>
<WebMethod()> _
Public Function CreateUser(ByVal accountName As String) As String
    Call InitialiseLog() : _log.AddHeader1("CreateUser")
    _log.AddText("Received Values           accountName: " & accountName, True)

    If Not VerifyNetworkConnection() Then
        Return Nothing
    End If

    _log.AddText(String.Format("Identity.Name: {0}", HttpContext.Current.User.Identity.Name), True)
    _log.AddText(String.Format("Identity.IsAuthenticated: {0}", HttpContext.Current.User.Identity.IsAuthenticated), True)
    If HttpContext.Current.User.Identity.IsAuthenticated Then

        If Not AdminRights(False) Then
            Call ReturnHTTPStatusCode403("CreateUser")
            Return Nothing
        End If

    Else
        Call ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
        Return Nothing
    End If

    _log.AddText("Authentication OK", True)

    Try
        ' The check sits inside the Try, so an empty or null name is logged and returned as a
        ' client fault.
        If String.IsNullOrEmpty(accountName) Then Throw New ArgumentNullException("accountName", "Value cannot be empty")


        _log.AddText("Creating user object", True)
        ' Enabled, ValidFrom and ValidTo are all assigned on this object before Create is called
        ' on it.
        Dim objUser As New Fenrirex.Core.User(accountName)
        objUser.Enabled = True
        ' DateTime.Now is the server's local time, not UTC, so the start of the window follows the
        ' server's clock and time zone.
        objUser.ValidFrom = System.DateTime.Now
        ' The end of the window is a constant, not derived from any input, so every account
        ' created here gets the same end date.
        objUser.ValidTo = New System.DateTime(9998, 12, 31)
        _log.AddText("Creating user account", True)
        objUser.Create()
        _log.AddText(String.Format("The identity {0} created the user account {1}.", GetCurrentIdentityName(), accountName), True)
        EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} created the user account {1}.", GetCurrentIdentityName(), accountName), EventLogEntryType.Information, 1694)
        _log.AddLineBlank()
        Return String.Format("User account {0} was created successfully.", accountName)

    Catch ex As Exception
        _log.AddText(String.Format("An error occurred while the identity {0} attempted to create the user account {1}.{2}Error: {3}", GetCurrentIdentityName(), accountName, vbNewLine, ex), True)
        EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred while the identity {0} attempted to create the user account {1}.{2}Error: {3}", GetCurrentIdentityName(), accountName, vbNewLine, ex.Message), EventLogEntryType.Error, 3694)
        ' Failures from construction, the property setters or Create all reach this handler and
        ' become client faults.
        Throw New SoapException(String.Format("An error occurred calling CreateUser. {0}", ex.Message), SoapException.ClientFaultCode)
    End Try

End Function




End Class
