' Locates and reads the product's objects in Active Directory and reads and writes tagged text
' values inside multi-valued attributes. Resource and role lookups both go through
' _domainControllerManager for searchers and LDAP paths: resources are searched on the primary
' domain, and role groups on the global catalog. GetResourceDirectoryEntry wraps the unhandled
' lookup, resetting the manager and retrying once on failure. GetDataInAttributeTag and
' SetDataInAttribute share one tag-prefix scheme, so one attribute can hold several independent
' values. GetDateFromADDS turns a large-integer attribute into a UTC Date, and InitialiseLog must
' run before any method that writes to Log.
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory

Partial Public Class ActiveDirectoryConnection
   Inherits AbstractConnection

#Region " Constants "

#End Region

#Region " Declarations "
#End Region

#Region " Methods "
   ''' <summary>
   ''' Builds a searcher for the object with the given GUID in the chosen scope. It returns Nothing
   ''' when the manager is offline or the scope is not one of the three handled. The caller owns the
   ''' returned searcher and should dispose it.
   ''' </summary>
   Private Function GetDirectorySearcherFromGUID(ByVal guid As Guid, ByVal scope As TargetScope) As DirectorySearcher
      Log.AddHeader2("GetDirectorySearcherFromGUID")

      Dim results As DirectorySearcher = Nothing

      Log.AddText(String.Format("DomainControllerManager Online: {0}", _domainControllerManager.Online), True, "GetDirectorySearcherFromGUID")

      ' When the manager is offline, no searcher is requested, so results stays Nothing and the
      ' filter step below is skipped.
      If _domainControllerManager.Online Then
         Log.AddText(String.Format("DomainControllerManager PrimaryDomainName: {0}", _domainControllerManager.PrimaryDomainName), True, "GetDirectorySearcherFromGUID")
         Log.AddText(String.Format("DomainControllerManager CurrentGCName: {0}", _domainControllerManager.CurrentGCName), True, "GetDirectorySearcherFromGUID")

         ' Each scope maps to one manager factory: GC searches the whole forest, while the two
         ' domain scopes search the member domain or the primary domain.
         Select Case scope
            Case TargetScope.GC
               results = _domainControllerManager.GetGlobalCatalogSearcher()
            Case TargetScope.CurrentDomain
               results = _domainControllerManager.GetDomainMemberSearcher()
            Case TargetScope.PrimaryDomain
               results = _domainControllerManager.GetDomainPrimarySearcher()
            Case Else
               'do nothing
         End Select
      End If

      If results Is Nothing Then
         Log.AddText("Searcher is nothing", True, "GetDirectorySearcherFromGUID")
      Else
         ' The GUID goes through ActiveDirectoryTools before being placed in the objectGUID
         ' filter, rather than through Guid.ToString.
         results.Filter = String.Format("(objectGUID={0})", ActiveDirectoryTools.GetLDAPFilterStringFromGUID(guid))
         Log.AddText(String.Format("Filter: {0}", results.Filter), True, "GetDirectorySearcherFromGUID")
      End If

      Log.AddText("Returning searcher", True, "GetDirectorySearcherFromGUID")
      Return results
   End Function

   ''' <summary>
   ''' Maps a role to the group GUID stored in the global settings. It returns the default (empty)
   ''' Guid when the role's feature switch is off or the role has no case.
   ''' </summary>
   Private Function GetRoleGuid(ByVal role As Roles) As Guid
      Log.AddHeader2("GetRoleGuid")

      Log.AddText("Received Values                  role: " & role.ToString(), True, "GetRoleGuid")

      Log.AddText("Calling GetGlobalSettings", True, "GetRoleGuid")
      ' Global settings are fetched on every call, so a changed setting takes effect on the next
      ' lookup without a restart here.
      Dim gSettings As GlobalSettings = Singleton.Instance().GetGlobalSettings()
      Log.AddText("GlobalSettings loaded", True, "GetRoleGuid")
      ' New Guid is the all-zero Guid, which callers test with = Nothing to mean "no group
      ' configured".
      Dim results As New Guid

      Select Case role
         Case Roles.Administrators
            results = New Guid(gSettings.GUIDAdministrators)
         Case Roles.Operators
            results = New Guid(gSettings.GUIDOperators)
         Case Roles.RADIUS
            ' For the optional roles the stored GUID is ignored while its feature flag is off, so
            ' a disabled feature reads as unconfigured even if a GUID is saved.
            If gSettings.RadiusFilterEnabled Then
               results = New Guid(gSettings.GUIDRadius)
            End If
         Case Roles.PSM
            If gSettings.PsmUsersGroupEnabled Then
               results = New Guid(gSettings.GUIDPsmUsers)
            End If
         Case Roles.PSMExclusion
            If gSettings.PsmRemediationAndAlertsExclusionGroupEnabled Then
               results = New Guid(gSettings.GUIDRemediationAndAlertsExclusion)
            End If
         Case Roles.ADpassThrough
            If gSettings.ADPassthroughEnabled Then
               results = New Guid(gSettings.GUIDADPassthrough)
            End If
         Case Roles.EnterpriseDomainControllers
            ' GetRoleDirectorySearcher checks for this role and never calls GetRoleGuid with it,
            ' so this exception only surfaces from other callers.
            Throw New NotSupportedException("EnterpriseDomainControllers role does not contain an Fenrirex GUID as it uses a Well Known SID.")
      End Select

      ' In Visual Basic, comparing a Guid to Nothing compares it to Guid.Empty.
      If results = Nothing Then
         Log.AddText("Returning Nothing", True, "GetRoleGuid")
      Else
         Log.AddText("Returning Guid", True, "GetRoleGuid")
      End If

      Return results
   End Function

   ''' <summary>
   ''' Finds a resource's directory entry, and tolerates one failure by resetting the domain
   ''' controller manager and trying again. A not-found resource returns Nothing without a retry,
   ''' because only exceptions set retry.
   ''' </summary>
   Private Function GetResourceDirectoryEntry(ByVal resource As Resources) As DirectoryEntry
      Log.AddHeader2("GetResourceDirectoryEntry")
      Log.AddText("Received Values              resource: " & resource.ToString(), True, "GetResourceDirectoryEntry")

      Dim results As DirectoryEntry = Nothing
      Dim retry As Boolean

      ' All three catch blocks do the same thing. The offline case reaches here as the
      ' AppDomainUnloadedException thrown by GetResourceDirectoryEntryUnhandled.
      Try
         Log.AddText("Calling GetResourceDirectoryEntryUnhandled", True, "GetResourceDirectoryEntry")
         results = GetResourceDirectoryEntryUnhandled(resource)
      Catch ex As AppDomainUnloadedException
         Log.AddText(String.Format("AppDomainUnloadedException Error: {0}", ex), True, "GetResourceDirectoryEntry")
         retry = True
      Catch ex As COMException
         Log.AddText(String.Format("COMException Error: {0}", ex), True, "GetResourceDirectoryEntry")
         retry = True
      Catch ex As Exception
         Log.AddText(String.Format("Exception Error: {0}", ex), True, "GetResourceDirectoryEntry")
         retry = True
      End Try

      Log.AddText(String.Format("retry: {0}", retry), True, "GetResourceDirectoryEntry")

      If retry Then
         Log.AddText("Reseting Domain Controller Manager", True, "GetResourceDirectoryEntry")
         ' The reset comes before the second attempt so that it runs against a refreshed manager
         ' rather than the failing state.
         _domainControllerManager.Reset()
         Log.AddText("Domain Controller Manager has been reset", True, "GetResourceDirectoryEntry")

         Try
            Log.AddText("Calling GetResourceDirectoryEntryUnhandled attempt #2", True, "GetResourceDirectoryEntry")
            results = GetResourceDirectoryEntryUnhandled(resource)
         Catch ex As Exception
            Log.AddText(String.Format("Error: {0}", ex), True, "GetResourceDirectoryEntry")
            ' Only the second failure escapes, wrapped with the original exception as its inner
            ' exception.
            Throw New ActiveDirectoryOperationException(String.Format("Unable to retrieve Resource Directory Entry from Active Directory after two attempts: {0}", ex.Message), ex)
         End Try
      End If

      If results Is Nothing Then
         Log.AddText("Returning Nothing", True, "GetResourceDirectoryEntry")
      Else
         Log.AddText("Returning Resource DirectoryEntry", True, "GetResourceDirectoryEntry")
      End If

      Return results
   End Function

   ''' <summary>
   ''' Does the actual primary-domain search for a resource with no error handling. It throws when
   ''' the manager is offline and returns Nothing when the searcher is unavailable or nothing
   ''' matches.
   ''' </summary>
   Private Function GetResourceDirectoryEntryUnhandled(ByVal resource As Resources) As DirectoryEntry
      Log.AddHeader2("GetResourceDirectoryEntryUnhandled")
      Log.AddText("Received Values              resource: " & resource.ToString(), True, "GetResourceDirectoryEntryUnhandled")

      Log.AddText(String.Format("DomainControllerManager Online: {0}", _domainControllerManager.Online), True, "GetResourceDirectoryEntryUnhandled")

      ' The offline branch throws instead of returning Nothing, so the wrapper can tell "cannot
      ' reach the directory" apart from "object not found".
      If _domainControllerManager.Online Then
         Log.AddText(String.Format("DomainControllerManager PrimaryDomainName: {0}", _domainControllerManager.PrimaryDomainName), True, "GetResourceDirectoryEntryUnhandled")
         Log.AddText(String.Format("DomainControllerManager CurrentGCName: {0}", _domainControllerManager.CurrentGCName), True, "GetResourceDirectoryEntryUnhandled")

         ' Using disposes the searcher on every exit path, including the early Returns inside the
         ' block.
         Using myPrimarySearcher As DirectorySearcher = _domainControllerManager.GetDomainPrimarySearcher()
            Log.AddText(String.Format("myPrimarySearcher is nothing: {0}", myPrimarySearcher Is Nothing), True, "GetResourceDirectoryEntryUnhandled")

            If myPrimarySearcher Is Nothing Then
               Log.AddText("Returning Nothing", True, "GetResourceDirectoryEntryUnhandled")
               Return Nothing
            End If

            ' The three hit/settings resources are serviceConnectionPoint objects identified by a
            ' keyword GUID constant. Only the realms container is matched by its distinguished
            ' name.
            Select Case resource
               Case Resources.GlobalSettings
                  myPrimarySearcher.Filter = String.Format("(&(objectClass=serviceConnectionPoint)(keywords={0}))", GlobalSettingGuid)
               Case Resources.AdministratorHit
                  myPrimarySearcher.Filter = String.Format("(&(objectClass=serviceConnectionPoint)(keywords={0}))", AdministratorHitGuid)
               Case Resources.OperatorHit
                  myPrimarySearcher.Filter = String.Format("(&(objectClass=serviceConnectionPoint)(keywords={0}))", OperatorHitGuid)
               Case Resources.RealmsContainer
                  ' The realms container is found by its full distinguished name under
                  ' CN=Fenrirex,CN=System of the primary domain.
                  myPrimarySearcher.Filter = String.Format("(&(objectCategory=container)(objectClass=container)(distinguishedName=CN={0},CN=Fenrirex,CN=System,{1}))", RealmsContainerName, ActiveDirectoryTools.GetDistinguishedNameFromDNSdomain(_domainControllerManager.PrimaryDomainName))
            End Select

            Log.AddText(String.Format("Searcher Filter: {0}", myPrimarySearcher.Filter), True, "GetResourceDirectoryEntryUnhandled")

            Log.AddText("Searching for serviceConnectionPoint", True, "GetResourceDirectoryEntryUnhandled")
            ' FindOne returns the first match or Nothing.
            Dim siteResult As SearchResult = myPrimarySearcher.FindOne()
            Log.AddText("Search complete", True, "GetResourceDirectoryEntryUnhandled")

            If siteResult Is Nothing Then
               Log.AddText("Returning Nothing", True, "GetResourceDirectoryEntryUnhandled")
               Return Nothing
            Else
               Log.AddText("Returning found directory entry", True, "GetResourceDirectoryEntryUnhandled")
               ' GetDirectoryEntry creates a new DirectoryEntry that outlives the disposed
               ' searcher. The caller owns it.
               Return siteResult.GetDirectoryEntry()
            End If
         End Using
      Else
         Throw New AppDomainUnloadedException("Domain Controller Manager is currently offline.")
      End If
   End Function

   ''' <summary>
   ''' Returns the text after the tag prefix in the first attribute value that starts with the tag
   ''' for the given type, or String.Empty when none matches. The search stops at the first match,
   ''' so duplicates after it are never seen.
   ''' </summary>
   Public Function GetDataInAttributeTag(ByVal attributes As String(), ByVal LDAPXMLdataType As LDAPdataType) As String
      Log.AddHeader2("GetDataInAttributeTag(String())")
      Log.AddText("Received Values            attributes: {0} items", attributes, True, "GetDataInAttributeTag")
      Log.AddText("                      LDAPXMLdataType: " & LDAPXMLdataType.ToString(), True, "GetDataInAttributeTag")

      Dim tag As String

      ' This tag table must match the one in SetDataInAttribute, because values are stored and
      ' found by prefix. Each tag ends with a colon, so a tag such as "FenrirexCoreUser:" cannot
      ' match an entry written under "FenrirexCoreUserProtected:".
      Select Case LDAPXMLdataType
         Case LDAPdataType.GlobalSettings
            tag = "FenrirexGlobalSettings:"
         Case LDAPdataType.GlobalSettingsProtected
            tag = "FenrirexGlobalSettingsProtected:"
         Case LDAPdataType.CoreUser
            tag = "FenrirexCoreUser:"
         Case LDAPdataType.CoreUserProtected
            tag = "FenrirexCoreUserProtected:"
         Case LDAPdataType.PinGridUser
            tag = "FenrirexPinGridUser:"
         Case LDAPdataType.PinGridUserProtected
            tag = "FenrirexPinGridUserProtected:"
         Case LDAPdataType.PinPhraseUser
            tag = "FenrirexPinPhraseUser:"
         Case LDAPdataType.PinPhraseUserProtected
            tag = "FenrirexPinPhraseUserProtected:"
         Case LDAPdataType.PinPassUser
            tag = "FenrirexPinPassUser:"
         Case LDAPdataType.PinPassUserProtected
            tag = "FenrirexPinPassUserProtected:"
         Case LDAPdataType.YubiKeyOtpUserProtected
            tag = "FenrirexYubiKeyOtpUserProtected:"
         Case LDAPdataType.FenrirexEnabled
            tag = "FenrirexEnabled:"
         Case Else
            tag = String.Empty
      End Select

      Log.AddText(String.Format("tag: {0}", tag), True, "GetDataInAttributeTag")

      Try
         For Each entry As String In attributes
            Log.AddText(String.Format("entry length: {0}", entry.Length), True, "GetDataInAttributeTag")
            ' Left returns the whole string when it is shorter than the tag, so short entries
            ' simply fail to match instead of throwing.
            If Left(entry, tag.Length) = tag Then
               Log.AddText(String.Format("Tag found, returning without prefix. Entry: {0}", entry), True, "GetDataInAttributeTag")
               ' Remove(0, tag.Length) strips the prefix. For example, "FenrirexEnabled:True" with
               ' tag "FenrirexEnabled:" yields "True".
               Return entry.Remove(0, tag.Length)
            End If
         Next
      Catch ex As Exception
         ' Any error during the scan is only logged, so the caller gets String.Empty, which looks
         ' the same as "no such tag".
         Log.AddText(String.Format("Error: {0}", ex), True, "GetDataInAttributeTag")
      End Try


      Log.AddText("Return Empty String", True, "GetDataInAttributeTag")
      Return String.Empty
   End Function

   ''' <summary>
   ''' Adapter for a DirectoryEntry property collection: copies the values to a String array and
   ''' reuses the array overload.
   ''' </summary>
   Public Function GetDataInAttributeTag(ByVal attributes As PropertyValueCollection, ByVal LDAPXMLdataType As LDAPdataType) As String
      Log.AddHeader2("GetDataInAttributeTag(PropertyValueCollection)")
      Log.AddText("Received Values            attributes: " & attributes.Count.ToString(), True, "GetDataInAttributeTag")
      Log.AddText("                      LDAPXMLdataType: " & LDAPXMLdataType.ToString(), True, "GetDataInAttributeTag")

      ' With Count 0 this declares an empty array (upper bound -1), so the overload returns
      ' String.Empty.
      Dim myArray(attributes.Count - 1) As String
      Log.AddText("Copy attributes to array", True, "GetDataInAttributeTag")
      attributes.CopyTo(myArray, 0)
      Log.AddText("Calling GetDataInAttributeTag overload", True, "GetDataInAttributeTag")
      Return GetDataInAttributeTag(myArray, LDAPXMLdataType)
   End Function

   ''' <summary>
   ''' Same adapter for search-result property values, so cached search results and bound entries
   ''' decode the same way.
   ''' </summary>
   Public Function GetDataInAttributeTag(ByVal attributes As ResultPropertyValueCollection, ByVal LDAPXMLdataType As LDAPdataType) As String
      Log.AddHeader2("GetDataInAttributeTag(ResultPropertyValueCollection)")
      Log.AddText("Received Values            attributes: " & attributes.Count.ToString(), True, "GetDataInAttributeTag")
      Log.AddText("                      LDAPXMLdataType: " & LDAPXMLdataType.ToString(), True, "GetDataInAttributeTag")

      Dim myArray(attributes.Count - 1) As String
      Log.AddText("Copy attributes to array", True, "GetDataInAttributeTag")
      attributes.CopyTo(myArray, 0)
      Log.AddText("Calling GetDataInAttributeTag overload", True, "GetDataInAttributeTag")
      Return GetDataInAttributeTag(myArray, LDAPXMLdataType)
   End Function

   ''' <summary>
   ''' Set data in the supplied attributes for the specified LDAPdataType. If data is empty then the attribute tag is removed from the attributes.
   ''' </summary>
   ''' <param name="attributes">The attributes to modify.</param>
   ''' <param name="data">The data to save.</param>
   ''' <param name="LDAPXMLdataType">Dataype to be saved into LDAP attribute.</param>
   Private Sub SetDataInAttribute(ByVal attributes As PropertyValueCollection, ByVal data As String, ByVal LDAPXMLdataType As LDAPdataType)
      Log.AddHeader2("SetDataInAttribute")
      Log.AddText("Received Values            attributes: " & attributes.ToString(), True, "SetDataInAttribute")
      Log.AddText("Received Values       LDAPXMLdataType: " & LDAPXMLdataType.ToString(), True, "SetDataInAttribute")
      Log.AddText("Received Values                  data: " & data, True, "SetDataInAttribute")

      Dim tag As String

      Select Case LDAPXMLdataType
         Case LDAPdataType.GlobalSettings
            tag = "FenrirexGlobalSettings:"
         Case LDAPdataType.GlobalSettingsProtected
            tag = "FenrirexGlobalSettingsProtected:"
         Case LDAPdataType.CoreUser
            tag = "FenrirexCoreUser:"
         Case LDAPdataType.CoreUserProtected
            tag = "FenrirexCoreUserProtected:"
         Case LDAPdataType.PinGridUser
            tag = "FenrirexPinGridUser:"
         Case LDAPdataType.PinGridUserProtected
            tag = "FenrirexPinGridUserProtected:"
         Case LDAPdataType.PinPhraseUser
            tag = "FenrirexPinPhraseUser:"
         Case LDAPdataType.PinPhraseUserProtected
            tag = "FenrirexPinPhraseUserProtected:"
         Case LDAPdataType.PinPassUser
            tag = "FenrirexPinPassUser:"
         Case LDAPdataType.PinPassUserProtected
            tag = "FenrirexPinPassUserProtected:"
         Case LDAPdataType.YubiKeyOtpUserProtected
            tag = "FenrirexYubiKeyOtpUserProtected:"
         Case LDAPdataType.FenrirexEnabled
            tag = "FenrirexEnabled:"
         Case Else
            tag = String.Empty
      End Select

      Log.AddText(String.Format("tag: {0}", tag), True, "SetDataInAttribute")

      Try
         ' Matches are collected first and removed afterwards, because removing from a collection
         ' while For Each walks it would break the enumeration.
         Dim toRemove As New List(Of String)
         ' Every existing value with this tag is found, not just the first, so repeated calls
         ' leave at most one tagged value per type.
         For Each entry As String In attributes
            Log.AddText(String.Format("entry: {0}", entry), True, "SetDataInAttribute")
            If Left(entry, tag.Length) = tag Then
               Log.AddText("Tag match found, tracking for removal.", True, "SetDataInAttribute")
               toRemove.Add(entry)
            End If
         Next

         For Each item In toRemove
            Log.AddText(String.Format("Removing existing Entry: {0}", item), True, "SetDataInAttribute")
            attributes.Remove(item)
            Log.AddText("Removed", True, "SetDataInAttribute")
         Next

         ' With empty data the old values are removed and nothing is added, which is how a value
         ' is cleared. The change is made to the collection only; nothing here commits it to the
         ' directory.
         If (Not String.IsNullOrEmpty(tag)) AndAlso (Not String.IsNullOrEmpty(data)) Then
            Log.AddText(String.Format("Add entry: {0}{1}", tag, data), True, "SetDataInAttribute")
            attributes.Add(String.Format("{0}{1}", tag, data))
         End If
      Catch ex As Exception
         'DO NOT modify event or message text without consulting Fenrirex Code Changes 
         EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("Unable to save XML data to directory for tag {0}: {1}", tag, ex.Message), EventLogEntryType.Warning, 2809)
         Log.AddText(String.Format("Unable to save XML data to directory for tag {0}: {1}", tag, ex), True, "SetDataInAttribute")
         Log.AddText("Throw ApplicationException", True, "SetDataInAttribute")
         ' The event log entry and the exception carry the same message, so a failed save can be
         ' traced from either.
         Throw New ApplicationException(String.Format("Unable to save XML data to directory for tag {0}: {1}", tag, ex))
      End Try
   End Sub

   ''' <summary>
   ''' Returns a global catalog subtree searcher filtered to the role's group, or Nothing when the
   ''' role has no configured group GUID. The enterprise domain controllers role is matched by a
   ''' fixed objectSID instead of a GUID.
   ''' </summary>
   Private Function GetRoleDirectorySearcher(ByVal role As Roles) As DirectorySearcher
      Log.AddHeader2("GetRoleDirectorySearcher")
      Log.AddText("Received Values                  role: " & role.ToString(), True, "GetRoleDirectorySearcher")

      Dim groupGuid As Guid
      ' This role is excluded before calling GetRoleGuid, which throws NotSupportedException for
      ' it.
      If role <> Roles.EnterpriseDomainControllers Then
         Log.AddText("Calling GetRoleGuid", True, "GetRoleDirectorySearcher")
         groupGuid = GetRoleGuid(role)
      End If

      ' For the excluded role groupGuid stays empty by design, so the role test keeps it from
      ' being treated as unconfigured.
      If groupGuid = Nothing AndAlso role <> Roles.EnterpriseDomainControllers Then
         Log.AddText("No groupGuid was found, Returning nothing.", True, "GetRoleDirectorySearcher")
         Return Nothing
      End If

      Log.AddText("Getting Searcher from Global Catalog", True, "GetRoleDirectorySearcher")
      Dim mySearcher As DirectorySearcher = _domainControllerManager.GetGlobalCatalogSearcher
      ' Subtree scope is set explicitly so the filter matches at any depth below the searcher's
      ' root.
      mySearcher.SearchScope = SearchScope.Subtree
      If role = Roles.EnterpriseDomainControllers Then
         ' The objectSID value is written as an escaped byte string, which is how LDAP filters
         ' match binary attributes.
         mySearcher.Filter = "(&(objectClass=foreignSecurityPrincipal)(objectSID=\01\01\00\00\00\00\00\05\09\00\00\00))"
      Else
         Log.AddText("Calling GetLDAPFilterStringFromGUID", True, "GetRoleDirectorySearcher")

         Dim groupNameGuid As String = ActiveDirectoryTools.GetLDAPFilterStringFromGUID(groupGuid)
         mySearcher.Filter = String.Format("(objectGUID={0})", groupNameGuid)
      End If
      Log.AddText(String.Format("Search Filter: {0}", mySearcher.Filter), True, "GetRoleDirectorySearcher")

      Return mySearcher
   End Function

   ''' <summary>
   ''' Resolves a role's group to a writable LDAP DirectoryEntry. Every failure, including a Nothing
   ''' searcher or no match, is wrapped in an ApplicationException that names the role.
   ''' </summary>
   Private Function GetRoleDirectoryEntry(ByVal role As Roles) As DirectoryEntry
      Log.AddHeader2("GetRoleDirectoryEntry")
      Log.AddText("Received Values                  role: " & role.ToString(), True, "GetRoleDirectoryEntry")

      Dim roleDirectoryEntry As DirectoryEntry

      Try
         ' If the role is unconfigured this is Nothing, and the next line's NullReferenceException
         ' lands in the catch below.
         Dim mySearcher As DirectorySearcher = GetRoleDirectorySearcher(role)
         ' Only the path of the match is used, so the search asks for property names and not their
         ' values.
         mySearcher.PropertyNamesOnly = True

         Log.AddText("Performing search for group", True, "GetRoleDirectoryEntry")
         ' Bound over LDAP on a DC of the group's domain: the callers change the group, and the
         ' global catalog the search ran on takes no writes.
         roleDirectoryEntry = New DirectoryEntry(_domainControllerManager.GetLdapPathWithServerFqdn(mySearcher.FindOne.Path.Replace("GC://", "LDAP://")))
         Log.AddText(String.Format("group path: {0}", roleDirectoryEntry.Path), True, "GetRoleDirectoryEntry")
      Catch ex As Exception
         Log.AddText(String.Format("Error: {0}", ex), True, "GetRoleDirectoryEntry")
         Log.AddText("Throwing ApplicationException", True, "GetRoleDirectoryEntry")
         Throw New ApplicationException(String.Format("Unable to access the Group Directory Entry for the role {0}.", role), ex)
      End Try

      Log.AddText("Returning Group Directory Entry Object", True, "GetRoleDirectoryEntry")
      Return roleDirectoryEntry
   End Function

   ''' <summary>
   ''' Reads a large-integer attribute (two 32-bit halves exposed through COM) as a UTC Date.
   ''' Missing values, zero and any error all give Date.MinValue.
   ''' </summary>
   Private Function GetDateFromADDS(ByVal user As User, ByVal propertyName As String) As Date
      Try
         ' Properties(name).Value is Nothing when the attribute is absent on the object.
         Dim propertyValue As Object = user.DirectoryEntry.Properties(propertyName).Value
         If propertyValue Is Nothing Then
            Log.AddText(String.Format("Could not load property ""{0}"" for user {1}. Returning Date.MinValue", propertyName, user), True, "GetDateFromADDS")
            Return Date.MinValue
         End If

         ' The value is a COM object with no .NET type available, so HighPart and LowPart are read
         ' by late-bound reflection.
         Dim highPart As Integer = Convert.ToInt32(propertyValue.GetType().InvokeMember("HighPart", BindingFlags.GetProperty, Nothing, propertyValue, Nothing))
         Dim lowPart As Integer = Convert.ToInt32(propertyValue.GetType().InvokeMember("LowPart", BindingFlags.GetProperty, Nothing, propertyValue, Nothing))

         ' LowPart is really unsigned but arrives as a signed Integer. Adding 1 to highPart makes
         ' up for the negative low half in the sum below.
         If (lowPart < 0) Then
            ' Incrementing Integer.MaxValue would overflow, so that case maps straight to
            ' Date.MaxValue.
            If (highPart = Integer.MaxValue) Then
               Return Date.MaxValue
            Else
               highPart += 1
            End If
         End If

         ' Worked example: high 1, low -1 (unsigned 4294967295) becomes high 2, and 2 × 4294967296
         ' + (-1) = 8589934591, which equals 1 × 2^32 + 4294967295.
         Dim value As Long = (highPart * (CLng(UInteger.MaxValue) + 1)) + lowPart
         ' A zero value is treated as "never set" and mapped to Date.MinValue rather than the
         ' file-time epoch.
         If value = 0 Then
            Return Date.MinValue
         Else
            ' FromFileTimeUtc reads the value as 100-nanosecond ticks since 1601 UTC. A negative
            ' value throws and ends up as Date.MinValue through the catch.
            Return Date.FromFileTimeUtc(value)
         End If
      Catch ex As Exception
         Log.AddText(String.Format("Error loading property ""{0}"" for user {1}: {2}", propertyName, user, ex), True, "GetDateFromADDS")
         Return Date.MinValue
      End Try
   End Function

   ''' <summary>
   ''' Registers the event source and opens the shared log file on first use. Later calls leave an
   ''' existing Log untouched.
   ''' </summary>
   Private Sub InitialiseLog()
      Try
         ' The source is registered first so that the catch below, and SetDataInAttribute's
         ' warnings, can write to the event log.
         If Not EventLog.SourceExists(EventLogs.FenrirexAD) Then
            EventLog.CreateEventSource(EventLogs.FenrirexAD, "Application")
         End If

         If Log Is Nothing Then
            ' The logfile comes from the shared Singleton, so other components asking for the same
            ' name may share it.
            Log = Singleton.Instance().GetLogfile(LogfileName, False)

            Log.AddHeader1("Active Directory Connection Initialise Log")
            Log.AddText(String.Format("   LoggingFolder    : {0}", Log.LogFilePath), True, "InitialiseLog")
         End If
      Catch ex As Exception
         'DO NOT modify event or message text without consulting Fenrirex Code Changes 
         EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("An unexpected error occurred initialising the log files.{0}{1}", vbCrLf, ex.Message), EventLogEntryType.Error, 3509)
         ' The new exception has no inner exception; the cause is recorded only in the event log
         ' message above.
         Throw New ApplicationException("Error initialising log.")
      End Try
   End Sub
#End Region

End Class
