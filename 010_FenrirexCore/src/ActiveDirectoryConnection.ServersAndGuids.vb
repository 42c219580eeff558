Imports System.ComponentModel
Imports System.Security.Principal
Imports System.Text
Imports System.Net.WebRequestMethods
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Runtime.InteropServices
Imports System.Reflection

Partial Public Class ActiveDirectoryConnection
    Inherits AbstractConnection

    ''' <summary>
    ''' Works in three stages that all report into sb, which must be non-null: find this computer's
    ''' account by DNS host name, add that account to the group identified by serverGUID, then
    ''' create or update a service connection point under the account. Failures in the first two
    ''' stages become Warning or Error lines, and the method moves on to the next stage. A missing
    ''' account does cause the connection point stage to be skipped.
    ''' </summary>
    Private Sub AddComputerToServersGroupAD(ByVal serverGUID As String, ByVal sb As StringBuilder)

        Log.AddHeader2("AddComputerToServersGroupAD")
        Log.AddText("Received Values      sb exists: " + (sb IsNot Nothing).ToString, True, "AddComputerToServersGroupAD")
        Log.AddText("                    serverGUID: " + serverGUID, True, "AddComputerToServersGroupAD")

        ' Declared outside the Try so later stages can test it. It stays Nothing when the search
        ' finds nothing or throws.
        Dim server As SearchResult = Nothing
        ' Stays empty when the lookup fails. That empty value is what the member update in the
        ' group stage then receives.
        Dim serverPath As String = String.Empty

        Try
            Log.AddText($"Locating {GetComputerFQDN()} in the Active Directory...", True, "AddComputerToServersGroupAD")
            ' "Done." is appended to this same line once the distinguished name is read.
            sb.Append($"- Locating {GetComputerFQDN()} in the Active Directory...")
            ' The searcher is disposed at End Using, but the SearchResult in server is kept and
            ' used after it.
            Using searcher As DirectorySearcher = _domainControllerManager.GetDomainSearcher(GetComputerDnsDomainName, "")
                Log.AddText($"Domain Controller Searcher created", True, "AddComputerToServersGroupAD")
                searcher.SearchScope = SearchScope.Subtree
                ' Matches computer objects whose dNSHostName equals this machine's FQDN. FindOne
                ' returns the first match, or Nothing when there is none.
                searcher.Filter = $"(&(objectCategory=computer)(dNSHostName={GetComputerFQDN()}))"
                Log.AddText($"Search Filter: {searcher.Filter}", True, "AddComputerToServersGroupAD")
                ' Only distinguishedName is needed; it is read below to build serverPath.
                searcher.PropertiesToLoad.Add("distinguishedName")
                server = searcher.FindOne()
            End Using
            Log.AddText($"Search Result exists: {server IsNot Nothing}", True, "AddComputerToServersGroupAD")
            If server Is Nothing Then
                Log.AddText($"{GetComputerFQDN()} could not be found in the domain {GetComputerDnsDomainName()}.", True, "AddComputerToServersGroupAD")
                Log.AddText("Throwing ApplicationException", True, "AddComputerToServersGroupAD")
                ' Caught by the catch just below, so the caller sees this message as a Warning
                ' line rather than an exception, and the method carries on to the group stage.
                Throw New ApplicationException($"{GetComputerFQDN()} could not be found in the domain {GetComputerDnsDomainName()}.")
            End If
            ' Forward slashes in the distinguished name are escaped with a backslash. For
            ' example, "CN=A/B,DC=x" becomes "CN=A\/B,DC=x".
            serverPath = server.Properties("distinguishedName")(0).ToString.Replace("/", "\/")
            ' Leading spaces because this completes the "- Locating..." line started without a
            ' line break.
            sb.AppendLine("  Done.")
        Catch ex As Exception
            Log.AddText($"Error: {ex}", True, "AddComputerToServersGroupAD")
            ' After a lookup failure the method still tries the group stage. There serverPath is
            ' still empty.
            sb.AppendLine($"  Warning: {ex.Message}")
        End Try

        Log.AddText($"Adding {GetComputerFQDN()} computer account to {DirectoryGroups.Servers} Group...", True, "AddComputerToServersGroupAD")
        ' AppendLine ends this line, so the outcome of this stage is written on its own lines
        ' below.
        sb.AppendLine($"- Adding {GetComputerFQDN()} computer account to {DirectoryGroups.Servers} Group...")

        Try
            Log.AddText($"Calling GetDirectoryEntryFromGUID", True, "AddComputerToServersGroupAD")
            ' An invalid serverGUID string, or any lookup failure wrapped as
            ' ActiveDirectoryOperationException, lands in the general catch below and is
            ' reported as needing a manual add. Only a DirectoryServicesCOMException from the
            ' member update reaches the first catch.
            Using Fenrirex_Servers As DirectoryEntry = GetDirectoryEntryFromGUID(New Guid(serverGUID), TargetScope.PrimaryDomain)
                Log.AddText($"Adding member to group", True, "AddComputerToServersGroupAD")
                ' Adds the escaped distinguished name as one more value of the multi-valued member
                ' attribute. Nothing is written to the directory until CommitChanges.
                Fenrirex_Servers.Properties("member").Add(serverPath)
                Log.AddText($"Committing changes", True, "AddComputerToServersGroupAD")
                Fenrirex_Servers.CommitChanges()
                Log.AddText($"Changes commited", True, "AddComputerToServersGroupAD")
                sb.AppendLine("  Done.")
                ' The reboot notice is only written when the member commit succeeds.
                sb.AppendLine("************************************")
                sb.AppendLine("  Note: A reboot will be required.")
                sb.AppendLine("************************************")
            End Using
        Catch ex_COM As DirectoryServicesCOMException
            Log.AddText($"Error: {ex_COM}", True, "AddComputerToServersGroupAD")
            ' Puts the outcome on a fresh line, since the stage header already ended with a line
            ' break.
            sb.Append(vbCrLf)
            ' Both codes are reported as the account already being a member rather than as a
            ' failure.
            If ex_COM.ErrorCode = &H8007200D Or ex_COM.ErrorCode = &H80071392 Then ' These error numbers do not come back with anything we can use to determine if the object exists.
                sb.AppendLine($"  The MyID Authentication Server computer account is already a member of the {DirectoryGroups.Servers} group.{vbCrLf}  Done.")
            Else
                sb.AppendLine($"  Warning: {ex_COM.Message}{vbCrLf}")
            End If
        Catch ex As Exception
            Log.AddText($"Error: {ex}", True, "AddComputerToServersGroupAD")
            sb.AppendLine()
            ' The Message of the wrapped or parsing exception is included, so the caller sees why
            ' the lookup failed.
            sb.AppendLine($"  Error: The MyID Authentication Server computer account must be manually added to the {DirectoryGroups.Servers} group: {ex.Message}{vbCrLf}")
        End Try

        ' Append without a line break, so the following "Done." or message continues this
        ' line.
        sb.Append("- Adding MyID Authentication Server Service Connection Point to AD...")

        ' Assigned in both branches of the Try below, so it always holds a string before use.
        Dim productVersion As String

        Try
            Log.AddText("Getting assembly version", True, "AddComputerToServersGroupAD")
            ' FullName has the form "Name, Version=x.y.z.w, Culture=..., PublicKeyToken=...".
            ' Splitting on commas and taking element 1 gives "Version=x.y.z.w". The legacy search
            ' in OtherLegacyServersExist matches exactly this "Version=" form in description.
            productVersion = Assembly.GetExecutingAssembly.GetName.FullName
            productVersion = productVersion.Split(","c)(1).Trim
        Catch ex As Exception
            Log.AddText($"Error: {ex}", True, "AddComputerToServersGroupAD")
            ' The fallback keeps the "Version=" prefix. It does not match any legacy filter,
            ' because each of those needs a digit 3 or 4 after the equals sign.
            productVersion = "Version=Unknown"
        End Try

        Log.AddText($"Version: {productVersion}", True, "AddComputerToServersGroupAD")
        ' This needs server from the first search. If the computer was not found, as reported
        ' above, the connection point is not added. The line is outside any Try, so an
        ' exception here leaves the method and is not reported through sb.
        If server Is Nothing Then
            ' Ends the "- Adding ... Service Connection Point" line that was left open above.
            sb.AppendLine()
            Return
        End If
        ' Binds to the computer object that was found. The connection point is created as a child
        ' of this object, and the Using disposes the binding at the end.
        Using entry = server.GetDirectoryEntry()
            Dim connectionPoint As DirectoryEntry = Nothing

            Try
                Log.AddText($"Adding serviceConnectionPoint", True, "AddComputerToServersGroupAD")
                ' Children.Add only builds the new child in memory. The directory is not touched
                ' until CommitChanges, which is where a conflict or access error is raised.
                connectionPoint = entry.Children.Add("CN=FenrirexServer", "serviceConnectionPoint")
                Log.AddText($"Setting properties", True, "AddComputerToServersGroupAD")
                connectionPoint.Properties("vendor").Add("Fenrirex")
                ' This GUID constant in keywords is what OtherLegacyServersExist filters on to
                ' find server connection points across the forest.
                connectionPoint.Properties("keywords").Add(FenrirexServerServiceConnectionPointGuid)
                ' Holds the "Version=..." string built above. The legacy search matches on its
                ' prefix.
                connectionPoint.Properties("description").Add(productVersion)
                Log.AddText($"Committing changes", True, "AddComputerToServersGroupAD")
                connectionPoint.CommitChanges()
                Log.AddText($"Changes commited", True, "AddComputerToServersGroupAD")
                ' Close is called here, and the Finally block still disposes the same object
                ' afterwards.
                connectionPoint.Close()
                Log.AddText($"Entry closed", True, "AddComputerToServersGroupAD")
                sb.AppendLine("  Done.")
            Catch ex As UnauthorizedAccessException
                Log.AddText($"Error: {ex}", True, "AddComputerToServersGroupAD")
                sb.AppendLine("  Unable to create MyID Authentication Server Service Connection Point.")
                sb.AppendLine($"  Error: {ex.Message}{vbCrLf}")
            Catch ex_COM As DirectoryServicesCOMException
                Log.AddText($"Error: {ex_COM}", True, "AddComputerToServersGroupAD")
                ' Only this code is described as an existing point. Any other COM error is printed
                ' as an error, yet both paths fall through to the find-and-update below.
                If ex_COM.ErrorCode = &H80071392 Then
                    sb.AppendLine($"{vbCrLf}  MyID Authentication Server Service Connection Point already exists, updating...")
                Else
                    sb.AppendLine($"{vbCrLf}  Error: ""CN=FenrirexServer"" {ex_COM.Message}")
                End If
                Try
                    Log.AddText($"Finding serviceConnectionPoint", True, "AddComputerToServersGroupAD")
                    ' Releases the uncommitted child from the failed Add before the variable is
                    ' reused for the found entry.
                    If connectionPoint IsNot Nothing Then connectionPoint.Dispose()
                    ' Cleared first so that, if Find throws, the Finally block does not dispose
                    ' the already disposed entry a second time.
                    connectionPoint = Nothing
                    ' Find throws when no such child exists. That exception is caught just below
                    ' and reported as an update failure.
                    connectionPoint = entry.Children.Find("CN=FenrirexServer", "serviceConnectionPoint")
                    Log.AddText($"Setting properties", True, "AddComputerToServersGroupAD")
                    ' Vendor and keywords are cleared on the found entry before adding, like
                    ' description.
                    connectionPoint.Properties("vendor").Clear()
                    connectionPoint.Properties("vendor").Add("Fenrirex")
                    connectionPoint.Properties("keywords").Clear()
                    connectionPoint.Properties("keywords").Add(FenrirexServerServiceConnectionPointGuid)
                    ' Description is cleared before adding so it holds one value, the current
                    ' version. The legacy search reads description(0).
                    connectionPoint.Properties("description").Clear()
                    connectionPoint.Properties("description").Add(productVersion)
                    Log.AddText($"Committing changes", True, "AddComputerToServersGroupAD")
                    connectionPoint.CommitChanges()
                    Log.AddText($"Changes commited", True, "AddComputerToServersGroupAD")
                    connectionPoint.Close()
                    Log.AddText($"Entry closed", True, "AddComputerToServersGroupAD")
                    sb.AppendLine("  Done.")
                Catch ex As Exception
                    Log.AddText($"  Error: {ex}", True, "AddComputerToServersGroupAD")
                    ' The message is written on lines of its own, after the line left open before
                    ' the create attempt.
                    sb.AppendLine($"  Unable to update the MyID Authentication Server Service Connection Point.{vbCrLf}  Error: {ex.Message}{vbCrLf}")
                End Try
            Finally
                ' This disposes whichever entry connectionPoint last referred to, whether it
                ' was created or found, including after Close.
                If connectionPoint IsNot Nothing Then
                    connectionPoint.Dispose()
                End If
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Unlike the server variant, nothing is reported to the caller. Search, create and update
    ''' failures are only logged.
    ''' </summary>
    Public Sub AddDCAgentServiceConnectionPoint()

        Log.AddHeader2("AddDCAgentServiceConnectionPoint")

        Dim server As SearchResult = Nothing

        Try
            Log.AddText($"Locating {GetComputerFQDN()} in the Active Directory...", True, "AddDCAgentServiceConnectionPoint")
            ' Same domain search as the server variant, with the result kept past the searcher's
            ' disposal for use in the creation stage.
            Using searcher As DirectorySearcher = _domainControllerManager.GetDomainSearcher(GetComputerDnsDomainName, "")
                Log.AddText($"Domain Controller Searcher created", True, "AddDCAgentServiceConnectionPoint")
                searcher.SearchScope = SearchScope.Subtree
                searcher.Filter = $"(&(objectCategory=computer)(dNSHostName={GetComputerFQDN()}))"
                Log.AddText($"Search Filter: {searcher.Filter}", True, "AddDCAgentServiceConnectionPoint")
                searcher.PropertiesToLoad.Add("distinguishedName")
                server = searcher.FindOne()
            End Using
            Log.AddText($"Search Result exists: {server IsNot Nothing}", True, "AddDCAgentServiceConnectionPoint")
            ' A missing account is only logged. server stays Nothing, and the method returns
            ' before any connection point work.
            If server Is Nothing Then
                Log.AddText($"{GetComputerFQDN()} could not be found in the domain {GetComputerDnsDomainName()}.", True, "AddDCAgentServiceConnectionPoint")
            Else
                ' The escaped path is used here only for logging.
                Dim serverPath = server.Properties("distinguishedName")(0).ToString.Replace("/", "\/")
                Log.AddText($"Computer account path: {serverPath}", True, "AddDCAgentServiceConnectionPoint")
            End If
        Catch ex As Exception
            Log.AddText($"Error: {ex}", True, "AddDCAgentServiceConnectionPoint")
        End Try

        Dim productVersion As String

        Try
            Log.AddText("Getting assembly version", True, "AddDCAgentServiceConnectionPoint")
            productVersion = Assembly.GetExecutingAssembly.GetName.FullName
            ' Same "Version=x.y.z.w" extraction as the server variant, with the same fallback.
            productVersion = productVersion.Split(","c)(1).Trim
        Catch ex As Exception
            Log.AddText($"Error: {ex}", True, "AddDCAgentServiceConnectionPoint")
            productVersion = "Version=Unknown"
        End Try

        Log.AddText($"Version: {productVersion}", True, "AddDCAgentServiceConnectionPoint")

        ' This needs server from the search above. If the computer was not found, the
        ' connection point is not added.
        If server Is Nothing Then
            Return
        End If
        Using entry = server.GetDirectoryEntry()
            Dim connectionPoint As DirectoryEntry = Nothing

            Try
                Log.AddText($"Adding serviceConnectionPoint", True, "AddDCAgentServiceConnectionPoint")
                ' Uses its own child name and its own keywords GUID. A DC agent point and a server
                ' point can therefore sit side by side under one computer object without clashing.
                connectionPoint = entry.Children.Add("CN=FenrirexDCAgent", "serviceConnectionPoint")
                Log.AddText($"Setting properties", True, "AddDCAgentServiceConnectionPoint")
                connectionPoint.Properties("vendor").Add("Fenrirex")
                ' This GUID differs from the server one, so the legacy server search in
                ' OtherLegacyServersExist never matches DC agent points.
                connectionPoint.Properties("keywords").Add(FenrirexDcAgentServiceConnectionPointGuid)
                connectionPoint.Properties("description").Add(productVersion)
                Log.AddText($"Committing changes", True, "AddDCAgentServiceConnectionPoint")
                connectionPoint.CommitChanges()
                Log.AddText($"Changes commited", True, "AddDCAgentServiceConnectionPoint")
                connectionPoint.Close()
                Log.AddText($"Entry closed", True, "AddDCAgentServiceConnectionPoint")
            Catch ex As UnauthorizedAccessException
                ' As in the server variant, access denied on creation skips the update attempt.
                Log.AddText($"Error: {ex}", True, "AddDCAgentServiceConnectionPoint")
            Catch ex_COM As DirectoryServicesCOMException
                Log.AddText($"Error: {ex_COM}", True, "AddDCAgentServiceConnectionPoint")
                ' Only this code gets the "already exists" log line. Every COM error, whatever its
                ' code, still leads to the find-and-update below.
                If ex_COM.ErrorCode = &H80071392 Then
                    Log.AddText("MyID Authentication Server Service Connection Point already exists, updating...", True, "AddDCAgentServiceConnectionPoint")
                End If
                Try
                    Log.AddText($"Finding serviceConnectionPoint", True, "AddDCAgentServiceConnectionPoint")
                    ' The old reference is disposed but not cleared. If Find throws,
                    ' connectionPoint still refers to the disposed object when the Finally block
                    ' runs.
                    If connectionPoint IsNot Nothing Then connectionPoint.Dispose()
                    connectionPoint = entry.Children.Find("CN=FenrirexDCAgent", "serviceConnectionPoint")
                    Log.AddText($"Setting properties", True, "AddDCAgentServiceConnectionPoint")
                    connectionPoint.Properties("vendor").Clear()
                    connectionPoint.Properties("vendor").Add("Fenrirex")
                    connectionPoint.Properties("keywords").Clear()
                    connectionPoint.Properties("keywords").Add(FenrirexDcAgentServiceConnectionPointGuid)
                    ' Clearing first leaves description with a single value, the current version,
                    ' just as in the server variant.
                    connectionPoint.Properties("description").Clear()
                    connectionPoint.Properties("description").Add(productVersion)
                    Log.AddText($"Committing changes", True, "AddDCAgentServiceConnectionPoint")
                    connectionPoint.CommitChanges()
                    Log.AddText($"Changes commited", True, "AddDCAgentServiceConnectionPoint")
                    connectionPoint.Close()
                    Log.AddText($"Entry closed", True, "AddDCAgentServiceConnectionPoint")
                Catch ex As Exception
                    Log.AddText($"  Error: {ex}", True, "AddDCAgentServiceConnectionPoint")
                End Try
            Finally
                If connectionPoint IsNot Nothing Then
                    connectionPoint.Dispose()
                End If
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Any exception while reading the GlobalSettings resource entry counts as not configured.
    ''' The result is True only when an entry comes back.
    ''' </summary>
    Public Overrides Function DirectoryConfigured() As Boolean
        Log.AddHeader1("DirectoryConfigured")
        Dim ResourcesDirectoryEntry As DirectoryEntry = Nothing

        Try
            ' Only the presence of an entry matters here; its contents are not read.
            ResourcesDirectoryEntry = GetResourceDirectoryEntry(Resources.GlobalSettings)
        Catch ex As Exception
            Log.AddText($"Error checking DirectoryConfigured: {ex}", True, "DirectoryConfigured")
        End Try
        ' Assigning to the function name sets the return value. The entry can then be disposed
        ' without changing the result.
        DirectoryConfigured = (ResourcesDirectoryEntry IsNot Nothing)
        If ResourcesDirectoryEntry IsNot Nothing Then ResourcesDirectoryEntry.Dispose()
        Log.AddText($"Returning: {DirectoryConfigured}", True, "DirectoryConfigured")
    End Function

    ''' <summary>
    ''' Tries the lookup at most twice. Only a COMException on the first attempt leads to a
    ''' retry, and _domainControllerManager.Reset() runs between the attempts. Any other
    ''' first-attempt exception, or any second-attempt exception, is wrapped in
    ''' ActiveDirectoryOperationException. The result is returned as the inner call gives it.
    ''' </summary>
    Private Function GetDirectoryEntryFromGUID(ByVal guid As Guid, ByVal scope As TargetScope) As DirectoryEntry
        Log.AddHeader1("GetDirectoryEntryFromGUID")
        ' Only stays Nothing if the first attempt fails with a COMException and the second attempt
        ' returns Nothing.
        Dim output As DirectoryEntry = Nothing
        ' Defaults to False, so the second attempt runs only when the COMException catch sets it.
        Dim retry As Boolean

        Try
            Log.AddText("Calling GetDirectoryEntryFromGUIDUnhandled", True, "GetDirectoryEntryFromGUID")
            output = GetDirectoryEntryFromGUIDUnhandled(guid, scope)
        Catch ex_COM As COMException
            Log.AddText($"Error: {ex_COM}", True, "GetDirectoryEntryFromGUID")
            retry = True
        Catch ex As Exception
            Log.AddText($"Error: {ex}", True, "GetDirectoryEntryFromGUID")
            ' The original exception is kept as the inner exception, so callers can still examine
            ' it.
            Throw New ActiveDirectoryOperationException($"Unable to retrieve Directory Entry from GUID: {ex.Message}", ex)
        End Try

        Log.AddText($"retry: {retry}", True, "GetDirectoryEntryFromGUID")

        If retry Then
            Log.AddText("Calling ResetCurrentServerNames", True, "GetDirectoryEntryFromGUID")
            ' Runs before the second attempt so that the retry goes through the manager after its
            ' reset.
            _domainControllerManager.Reset()
            Log.AddText("Current server names have been reset", True, "GetDirectoryEntryFromGUID")
            Try
                Log.AddText("Calling GetDirectoryEntryFromGUIDUnhandled attempt #2", True, "GetDirectoryEntryFromGUID")
                output = GetDirectoryEntryFromGUIDUnhandled(guid, scope)
            Catch ex As Exception
                Log.AddText($"Error: {ex}", True, "GetDirectoryEntryFromGUID")
                Throw New ActiveDirectoryOperationException($"Unable to retrieve Directory Entry from GUID after two attempts: {ex.Message}", ex)
            End Try
        End If

        Log.AddText("Returning Directory Entry from searcher", True, "GetDirectoryEntryFromGUID")
        ' The caller takes ownership of the returned entry; AddComputerToServersGroupAD disposes
        ' it with Using.
        Return output
    End Function

    ''' <summary>
    ''' Same two-attempt pattern as GetDirectoryEntryFromGUID. A COMException triggers one retry
    ''' after Reset, and every other failure is wrapped in ActiveDirectoryOperationException.
    ''' </summary>
    Public Function GetDomainAndCommonNameFromGUID(ByVal guid As Guid, ByVal scope As TargetScope) As String
        Log.AddHeader1("GetDomainAndCommonNameFromGUID")
        ' Defaults to empty; every failure path throws instead of returning this default.
        Dim output As String = String.Empty
        Dim retry As Boolean

        Try
            Log.AddText("Calling GetDomainAndCommonNameFromGUIDUnhandled", True, "GetDomainAndCommonNameFromGUID")
            output = GetDomainAndCommonNameFromGUIDUnhandled(guid, scope)
        Catch ex_COM As COMException
            Log.AddText($"Error: {ex_COM}", True, "GetDomainAndCommonNameFromGUID")
            retry = True
        Catch ex As Exception
            Log.AddText($"Error: {ex}", True, "GetDomainAndCommonNameFromGUID")
            Throw New ActiveDirectoryOperationException($"Unable to retrieve Domain and CommonName from GUID: {ex.Message}", ex)
        End Try

        Log.AddText($"retry: {retry}", True, "GetDomainAndCommonNameFromGUID")

        If retry Then
            Log.AddText("Calling ResetCurrentServerNames", True, "GetDomainAndCommonNameFromGUID")
            ' As in GetDirectoryEntryFromGUID, the manager is reset only on the COMException path,
            ' never for other failures.
            _domainControllerManager.Reset()
            Log.AddText("Current server names have been reset", True, "GetDomainAndCommonNameFromGUID")
            Try
                Log.AddText("Calling GetDomainAndCommonNameFromGUIDUnhandled attempt #2", True, "GetDomainAndCommonNameFromGUID")
                output = GetDomainAndCommonNameFromGUIDUnhandled(guid, scope)
            Catch ex As Exception
                Log.AddText($"Error: {ex}", True, "GetDomainAndCommonNameFromGUID")
                Throw New ActiveDirectoryOperationException($"Unable to retrieve Domain and CommonName from GUID after two attempts: {ex.Message}", ex)
            End Try
        End If

        Log.AddText($"Returning: {output}", True, "GetDomainAndCommonNameFromGUID")
        Return output
    End Function

    ''' <summary>
    ''' Returns False when the manager is offline, no global catalog searcher is available,
    ''' nothing matches, or the only match is on this computer. Otherwise it writes warning
    ''' event 2848 listing every match and returns True.
    ''' </summary>
    Public Function OtherLegacyServersExist() As Boolean
        ' Defaults to False, which every early Return passes back.
        Dim output As Boolean
        Log.AddHeader1("OtherLegacyServersExist")
        Log.AddText($"DomainControllerManager Online: {_domainControllerManager.Online}", True, "OtherLegacyServersExist")
        If _domainControllerManager.Online Then
            ' A global catalog searcher, so the search covers the whole forest rather than one
            ' domain. A Nothing searcher is allowed by Using and leads to returning False.
            Using searcher As DirectorySearcher = _domainControllerManager.GetGlobalCatalogSearcher
                If searcher Is Nothing Then
                    Return output
                End If
                searcher.SearchScope = SearchScope.Subtree
                Log.AddText("Locating version 3.x, 4.0x, 4.1x and 4.2x Authentication Servers", True, "OtherLegacyServersExist")
                searcher.Filter = $"(|(&(objectClass=serviceConnectionPoint)(keywords={FenrirexServerServiceConnectionPointGuid})(description=Version\3d3.*))(&(objectClass=serviceConnectionPoint)(keywords={FenrirexServerServiceConnectionPointGuid})(description=Version\3d4.0*))(&(objectClass=serviceConnectionPoint)(keywords={FenrirexServerServiceConnectionPointGuid})(description=Version\3d4.1*))(&(objectClass=serviceConnectionPoint)(keywords={FenrirexServerServiceConnectionPointGuid})(description=Version\3d4.2*)))"
                ' description is loaded because the event message below reads description(0) from
                ' each result.
                searcher.PropertiesToLoad.Add("description")
                ' FindAll returns a SearchResultCollection, which the Using disposes after the
                ' loop.
                Using servers As SearchResultCollection = searcher.FindAll
                    Log.AddText($"Legacy Authentication Servers found: {servers.Count}", True, "OtherLegacyServersExist")
                    If servers.Count = 0 Then
                        Return output
                    ElseIf servers.Count = 1 _
                        AndAlso GetFQDNFromDN(servers(0).Path) = GetComputerFQDN() Then
                        Log.AddText("The local server is the only legacy MyID Authentication Server which will be upgraded by the Directory Configuration Wizard.", True, "OtherLegacyServersExist")
                        Return output
                    End If
                    Dim message As New StringBuilder($"{servers.Count} legacy MyID Authentication Servers have been found in the Forest:{vbCrLf}")
                    For Each server As SearchResult In servers
                        Log.AddText($"{server.Properties("description")(0)} found on {GetFQDNFromDN(server.Path)}", True, "OtherLegacyServersExist")
                        message.AppendLine($"- {server.Properties("description")(0).ToString.Replace("=", " ")} found on server {GetFQDNFromDN(server.Path)}")
                    Next
                    ' A single Warning entry with event ID 2848 lists every match. output becomes
                    ' True only after it has been written.
                    EventLog.WriteEntry(EventLogs.FenrirexAD, message.ToString, EventLogEntryType.Warning, 2848)
                    output = True
                End Using
            End Using
        End If
        Return output
    End Function

    ''' <summary>
    ''' Maps the AD groupType bitmask. 2, 4 and 8 are the global, domain-local and universal
    ''' scopes, and the sign bit (0x80000000) marks a security group. For example, -2147483646 =
    ''' 0x80000002 is a global security group, and -2147483643 = 0x80000005 adds the builtin bit
    ''' (1) to domain-local security. Any other combination, including extra flag bits, maps to
    ''' None.
    ''' </summary>
    Private Function GetGroupType(ByVal id As Integer) As GroupType
        Select Case id
            Case -2147483646
                Return GroupType.GlobalSecurity
            ' The distribution values are the bare scope bits, without the security sign bit.
            Case 2
                Return GroupType.GlobalDistribution
            Case -2147483644
                Return GroupType.LocalSecurity
            Case 4
                Return GroupType.LocalDistribution
            ' Only the builtin bit combined with domain-local security is recognised. The builtin
            ' bit with any other scope falls through to None.
            Case -2147483643
                Return GroupType.BuiltIn
            Case -2147483640
                Return GroupType.UniversalSecurity
            Case 8
                Return GroupType.UniversalDistribution
            Case Else
                ' Zero, any single flag outside this table, and any unlisted combination all end
                ' here.
                Return GroupType.None
        End Select
    End Function

End Class
