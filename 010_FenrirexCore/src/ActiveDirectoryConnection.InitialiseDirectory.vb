Imports Fenrirex.The_Logging_Module
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports Fenrirex.Enumerations.Enumerations
Imports Fenrirex.Enumerations
Imports System.Security.Principal
Imports System.Security.AccessControl
Imports System.Threading
Imports Fenrirex.ComputerHelper
Imports System.Data.SqlClient
Imports System.DirectoryServices.ActiveDirectory
Imports System.IdentityModel.Tokens
Imports System.IdentityModel.Tokens.Jwt
Imports System.Text
Imports Newtonsoft.Json
Imports System.IO
Imports Fenrirex.Common
Imports Fenrirex.Classes
Imports Fenrirex.Directory.Common
Imports Fenrirex.Directory
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography


Partial Public Class ActiveDirectoryConnection
	Inherits AbstractConnection


#Region "Public Methods"

#Region "Initialisation and Cleanup"

#Region "InitialiseDirectory"

	''' <summary>
	''' Prepares the directory in a fixed order: the Users container, then the administrators,
	''' operators and servers groups, then local and per-domain Builtin Administrators membership,
	''' then the CN=Fenrirex containers and the three service connection points, then their access
	''' rules, and finally the settings save. Returns False at the first hard failure: the Users
	''' container, any group lookup, create or SID read, the System container, or a container or
	''' connection point that can be neither created nor found. Every other failure is written to
	''' both logs and the run continues, so True means the end was reached, not that every step
	''' worked. globalSettings is changed in place: group GUIDs, schema version and the quadrant
	''' default. outputLog gets short messages for the user, while Log gets full exception text.
	''' primaryDomain is not checked for Nothing or empty.
	''' </summary>
	Public Overrides Function InitialiseDirectory(ByVal primaryDomain As String, ByVal globalSettings As GlobalSettings, ByVal outputLog As System.Text.StringBuilder) As Boolean
		' The received values are written to Log before the two Nothing checks below. A call that
		' throws therefore still leaves a record of what was passed in, including a primaryDomain
		' that is Nothing or empty.
		Log.AddHeader1("InitialiseDirectory")
		Log.AddText("Received Values         primaryDomain: " & primaryDomain, True, "InitialiseDirectory")
		Log.AddText("                globalSettings exists: " & (Not (globalSettings Is Nothing)).ToString, True, "InitialiseDirectory")
		Log.AddText("                     outputLog exists: " & (Not (outputLog Is Nothing)).ToString, True, "InitialiseDirectory")
		' Every later step writes to outputLog and reads or updates globalSettings, so both are
		' checked here and throw instead of returning False. When either exception is raised,
		' nothing in the directory or in the settings has been changed yet.
		If globalSettings Is Nothing Then
			Throw New ArgumentNullException("globalSettings")
		End If
		If outputLog Is Nothing Then
			Throw New ArgumentNullException("outputLog")
		End If

		' adsSearch and adsSearchResult are shared by every search in the method, and each search
		' overwrites them. A step may only read the result its own FindOne just produced. Code
		' placed between a search and its GetDirectoryEntry must not run another search.
		Dim adsSearch As DirectorySearcher
		Dim adsSearchResult As SearchResult
		' adsContainer and adsSystem are reassigned several times below, so which container either
		' one means depends on where it is read. adsFenrirexServersContainer and the three service
		' entries are each assigned once and keep that object through to the access-rule step.
		Dim adsUsers, adsFenrirexServersContainer, adsContainer, adsSystem As DirectoryEntry
		Dim adsFenrirexAdministratorsGroup, adsFenrirexOperatorsGroup, adsAuthenticationServersGroup, adsAuthenticationServerService, adsAdministratorsHitService, adsOperatorsHitService As DirectoryEntry
		' The three SIDs are read from each group's objectSID as soon as that group is settled.
		' They are used only to build the GenericAll rules in the securing step. globalSettings
		' keeps the groups' GUIDs, never these SIDs.
		Dim sidFenrirexAdministrators As SecurityIdentifier
		Dim sidFenrirexOperators As SecurityIdentifier
		Dim sidAuthenticationServers As SecurityIdentifier

		' Set to Nothing so the cleanup at the end can test each entry. Each group entry is
		' assigned later by lookup or creation.
		adsFenrirexAdministratorsGroup = Nothing
		adsFenrirexOperatorsGroup = Nothing
		adsAuthenticationServersGroup = Nothing

		' The version is only persisted by the Save near the end. A run that returns False early
		' leaves it unsaved.
		globalSettings.SetSchemaVersion(10)
		' The log line reads the value back through SchemaVersion, so it shows what the settings
		' object holds after SetSchemaVersion rather than the literal passed in.
		Log.AddText(String.Format("Set Schema version to: {0}", globalSettings.SchemaVersion), True, "InitialiseDirectory")

		Try
			' outputLog messages come in two parts. Append writes the step name without a line
			' break, and a later AppendLine writes the outcome, giving one line such as "-
			' Searching for Users container...  Done." An AppendLine inserted between the two
			' would split that line.
			outputLog.Append("- Searching for Users container...")
			Log.AddText("Searching for Users container...", False, "InitialiseDirectory")
			' Each primary-domain search gets a fresh searcher from the manager, always with an
			' empty second argument. Only the Builtin Administrators lookup further down passes
			' each domain name from the manager's list instead.
			adsSearch = _domainControllerManager.GetDomainSearcher(primaryDomain, "")
			adsSearch.SearchScope = SearchScope.Subtree
			' Results carry attribute names only. Values are read after GetDirectoryEntry binds
			' the object, as with objectSID and Guid below.
			adsSearch.PropertyNamesOnly = True
			' With subtree scope, the filter matches any container whose CN is Users anywhere in
			' the primary domain, and FindOne takes the first one the server returns. All three
			' product groups, when created, go into whichever container this search returns.
			adsSearch.Filter = ("(&(objectClass=container)(CN=Users))")
			adsSearchResult = adsSearch.FindOne
			' If no Users container exists, FindOne returns Nothing, and GetDirectoryEntry then
			' throws into the Catch below, returning False.
			adsUsers = adsSearchResult.GetDirectoryEntry
			outputLog.AppendLine("  Done.")
			Log.AddText("Done.", True, "InitialiseDirectory")
		Catch ex As Exception
			outputLog.AppendLine(String.Format("  Error: {0}{1}", (ex).Message, ControlChars.CrLf))
			Log.AddText(String.Format("Error: {0}", ex), True, "InitialiseDirectory")
			Log.AddText("Return False", True, "InitialiseDirectory")
			Return False
		End Try

		' Each of the three groups goes through the same stages in the same order: look up by the
		' saved GUID, create when no GUID is left, then read the SID. Only the administrators
		' group is followed by the local and current-account membership steps before the operators
		' group starts.
		Log.AddText(String.Format("Administrators GUID: {0}", globalSettings.GUIDAdministrators), True, "InitialiseDirectory")
		' The stored GUID is tried first. If no group has it, the GUID is cleared so the next If
		' creates a new group. Those two Ifs must stay in this order and test the same property.
		If Not (String.IsNullOrEmpty(globalSettings.GUIDAdministrators)) Then
			' This lookup is skipped entirely when no GUID is saved. Once it runs, any exception
			' inside it returns False rather than falling through to creation.
			Try
				outputLog.Append(String.Format("- Searching for the {0} group...", DirectoryGroups.Administrators))
				Log.AddText(String.Format("Searching for the {0} group...", DirectoryGroups.Administrators), True, "InitialiseDirectory")
				adsSearch = _domainControllerManager.GetDomainSearcher(primaryDomain, "")
				adsSearch.SearchScope = SearchScope.Subtree
				adsSearch.PropertyNamesOnly = True
				' objectGUID is a binary attribute, so the stored GUID text is matched through the
				' helper's filter string. A malformed stored GUID makes New Guid throw, which
				' lands in the Catch and returns False instead of recreating the group.
				adsSearch.Filter = (String.Format("(&(objectClass=group)(objectGUID={0}))", ActiveDirectoryTools.GetLDAPFilterStringFromGUID(New Guid(globalSettings.GUIDAdministrators))))
				Log.AddText(String.Format("Search Filter: {0}", adsSearch.Filter), True, "InitialiseDirectory")
				adsSearchResult = adsSearch.FindOne
				Log.AddText(String.Format("Search Result exists: {0}", (Not (adsSearchResult Is Nothing))), True, "InitialiseDirectory")
				If adsSearchResult Is Nothing Then
					globalSettings.GUIDAdministrators = String.Empty
					outputLog.AppendLine()
					outputLog.AppendLine("  Warning: The previously saved group could not be found. A new group will be created.")
					Log.AddText("Warning: The previously saved group could not be found. A new group will be created.", True, "InitialiseDirectory")
				Else
					' The found entry is kept and the saved GUID is left unchanged. The creation
					' block below therefore sees a non-empty GUID and is skipped for this group.
					adsFenrirexAdministratorsGroup = adsSearchResult.GetDirectoryEntry
					outputLog.AppendLine()
					outputLog.AppendLine(String.Format("  Group found at: {0}", adsFenrirexAdministratorsGroup.Path.Split("/"c)(adsFenrirexAdministratorsGroup.Path.Split("/"c).Length - 1)))
					Log.AddText(String.Format("Fenrirex Administrators Group Path: {0}", adsFenrirexAdministratorsGroup.Path), True, "InitialiseDirectory")
				End If
				' Done is written on both branches. In outputLog, a Warning line followed by Done
				' means the saved GUID was cleared and a new group is about to be created, not
				' that a group was found.
				outputLog.AppendLine("  Done.")
				Log.AddText("Done.", True, "InitialiseDirectory")
			Catch ex As Exception
				outputLog.AppendLine(String.Format("  Error: {0}{1}", (ex).Message, ControlChars.CrLf))
				Log.AddText(String.Format("Error: {0}{1}", ex, ControlChars.CrLf), True, "InitialiseDirectory")
				Log.AddText("Return False", True, "InitialiseDirectory")
				Return False
			End Try
		End If
		' This block is reached with an empty GUID in two cases: no GUID was ever saved, or the
		' block above just cleared one that matched no group. A GUID that matched skips this
		' block, and the found entry goes straight to the SID read.
		If String.IsNullOrEmpty(globalSettings.GUIDAdministrators) Then
			Try
				outputLog.Append(String.Format("- Creating the {0} group...", DirectoryGroups.Administrators))
				Log.AddText(String.Format("Creating the {0} group...", DirectoryGroups.Administrators), True, "InitialiseDirectory")
				' Children.Add only builds the new group entry in memory under the Users
				' container. Nothing reaches the directory until CommitChanges, so a name already
				' in use surfaces there and is handled by the general Catch that loads the
				' existing group.
				adsFenrirexAdministratorsGroup = adsUsers.Children.Add(String.Format("CN={0}", DirectoryGroups.Administrators), "group")
				' sAMAccountName gets the same text as the CN. The fallback search below finds the
				' group by that CN, so both names must keep following
				' DirectoryGroups.Administrators.
				adsFenrirexAdministratorsGroup.Properties("sAMAccountName").Add(DirectoryGroups.Administrators)
				adsFenrirexAdministratorsGroup.Properties("groupType").Add("-2147483640") 'GroupTypeFlags.ADS_GROUP_TYPE_SECURITY_ENABLED + GroupTypeFlags.ADS_GROUP_TYPE_GLOBAL_GROUP
				' CommitChanges is the call that writes the group. If it throws, the unsaved entry
				' in adsFenrirexAdministratorsGroup is either replaced by the fallback's loaded
				' entry or the run ends.
				adsFenrirexAdministratorsGroup.CommitChanges()
				' The five-second wait happens only when the primary domain has more than one
				' domain controller, giving replication time before later steps look up the new
				' group.
				If _domainControllerManager.GetAllDCs(False, primaryDomain).Count > 1 Then
					Log.AddText("Sleeping for 5 seconds to allow for replication", True, "InitialiseDirectory")
					Thread.Sleep(5000)
				End If
				Log.AddText("Group created", True, "InitialiseDirectory")
				' Guid is read after CommitChanges. Guid.ToString gives the hyphenated form of 32
				' hex digits grouped 8-4-4-4-12, which New Guid in the lookup above parses on the
				' next run, so the stored text round-trips.
				globalSettings.GUIDAdministrators = adsFenrirexAdministratorsGroup.Guid.ToString
				Log.AddText(String.Format("New Administrators GUID: {0}", globalSettings.GUIDAdministrators), True, "InitialiseDirectory")
			Catch ex As UnauthorizedAccessException
				' An UnauthorizedAccessException from Add or CommitChanges ends the run at once.
				' It never reaches the load-existing fallback that every other exception type from
				' this Try gets.
				outputLog.AppendLine(String.Format("  Unable to create {0} group.", DirectoryGroups.Administrators))
				Log.AddText(String.Format("Unable to create {0} group.{1}", DirectoryGroups.Administrators, ControlChars.CrLf), True, "InitialiseDirectory")
				outputLog.AppendLine(String.Format("  Error: {0}{1}", (ex).Message, ControlChars.CrLf))
				Log.AddText(String.Format("Error: {0}{1}", ex, ControlChars.CrLf), True, "InitialiseDirectory")
				Log.AddText("Return False", True, "InitialiseDirectory")
				Return False
			Catch ex As Exception
				' Any creation failure other than access denied, such as a name that already
				' exists, falls back to a search by CN in the primary domain. The first match is
				' used and its GUID becomes the saved one.
				Try
					' outputLog still ends with the "- Creating the group..." text written by
					' Append. This empty AppendLine closes that line so the fallback messages
					' start on lines of their own.
					outputLog.AppendLine()
					outputLog.AppendLine(String.Format("  Loading existing {0} group...", DirectoryGroups.Administrators))
					Log.AddText(String.Format("Loading existing {0} group...", DirectoryGroups.Administrators), True, "InitialiseDirectory")
					adsSearch = _domainControllerManager.GetDomainSearcher(primaryDomain, "")
					adsSearch.SearchScope = SearchScope.Subtree
					adsSearch.PropertyNamesOnly = True
					' The CN filter searches the whole primary-domain subtree, so a group of that
					' name outside the Users container is also accepted. When several match, only
					' the first returned is used.
					adsSearch.Filter = (String.Format("(&(objectClass=group)(CN={0}))", DirectoryGroups.Administrators))
					Log.AddText(String.Format("Search Filter: {0}", adsSearch.Filter), True, "InitialiseDirectory")
					adsSearchResult = adsSearch.FindOne
					Log.AddText(String.Format("Search Result exists: {0}", (Not (adsSearchResult Is Nothing))), True, "InitialiseDirectory")
					' If the CN search finds nothing, GetDirectoryEntry fails on Nothing and the
					' inner Catch returns False.
					adsFenrirexAdministratorsGroup = adsSearchResult.GetDirectoryEntry
					' The saved GUID is replaced with the loaded group's GUID. The Save at the end
					' then records this group, and the next run finds it by GUID without a
					' creation attempt.
					globalSettings.GUIDAdministrators = adsFenrirexAdministratorsGroup.Guid.ToString
					Log.AddText(String.Format("Administrators GUID: {0}", globalSettings.GUIDAdministrators), True, "InitialiseDirectory")
				Catch exx As Exception
					outputLog.AppendLine(String.Format("  Unable to locate the existing {0} group.", DirectoryGroups.Administrators))
					outputLog.AppendLine(String.Format("  Error: {0}{1}", (exx).Message, ControlChars.CrLf))
					Log.AddText(String.Format("Error: {0}{1}", exx, ControlChars.CrLf), True, "InitialiseDirectory")
					Log.AddText("Return False", True, "InitialiseDirectory")
					Return False
				End Try
			Finally
				' Finally runs on every way out of this Try, including each Return False inside
				' the Catches. A failed creation therefore still ends with Done in both logs,
				' after its error lines.
				outputLog.AppendLine("  Done.")
				Log.AddText("Done.", True, "InitialiseDirectory")
			End Try
		End If
		Try
			' Every path above either assigns the group entry or returns False, so the entry
			' exists here. A missing or unreadable objectSID still ends the run.
			sidFenrirexAdministrators = New SecurityIdentifier(CType(adsFenrirexAdministratorsGroup.Properties("objectSID").Value, Byte()), 0)
		Catch ex As Exception
			outputLog.AppendLine(String.Format("  Unable to retrieve SID for {0} group.", DirectoryGroups.Administrators))
			Log.AddText(String.Format("Unable to retrieve SID for {0} group.", DirectoryGroups.Administrators), True, "InitialiseDirectory")
			outputLog.AppendLine(String.Format("  Error: {0}{1}", (ex).Message, ControlChars.CrLf))
			Log.AddText(String.Format("Error: {0}{1}", ex, ControlChars.CrLf), True, "InitialiseDirectory")
			Log.AddText("Return False", True, "InitialiseDirectory")
			Return False
		End Try

		outputLog.AppendFormat(String.Format("- Adding {0} group to local Administrators group...", DirectoryGroups.Administrators))
		Log.AddText(String.Format("Adding {0} group to local Administrators group...", DirectoryGroups.Administrators), True, "InitialiseDirectory")
		' Up to 60 attempts, one second apart, so about 59 seconds at most. Only COM errors other
		' than already-member are retried. A non-COM inner exception stops at once. After the 60th
		' failure only a warning is written and the run goes on without returning False.
		For index As Integer = 1 To 60

			Try
				' S-1-5-32-544 is the well-known SID of the local Builtin Administrators group,
				' which is bound through the local SAM rather than by name.
				Using adsAdministratorsGroup As DirectoryEntry = ActiveDirectoryTools.GetGroupDirectoryEntryFromLocalSAM("S-1-5-32-544")
					' Name holds the relative name, so Substring(3) drops the "CN=" prefix:
					' "CN=Group A" gives "Group A". The result forms a WinNT provider path to the
					' domain group.
					Dim userPath As String = String.Format("WinNT://{0}/{1},group", primaryDomain, adsFenrirexAdministratorsGroup.Name.Substring(3))
					' DirectoryEntry.Invoke calls the native ADSI method through reflection. A
					' failure reaches the Catch wrapped in TargetInvocationException, with the COM
					' error as InnerException, which is why the Catch inspects InnerException
					' rather than ex itself.
					adsAdministratorsGroup.Invoke("Add", New Object() {userPath})
				End Using
				' Exit For ends the loop on the first pass that works. A further pass is reached
				' only through the sleep in the retryable branch.
				outputLog.AppendLine("  Done.")
				Log.AddText("Done.", True, "InitialiseDirectory")
				Exit For
			Catch ex As Exception
				Dim ExInner As Exception = ex
				' Matches on the exact type name, so a DirectoryServicesCOMException inner
				' exception does not take this branch. It falls to the immediate-error path below
				' instead.
				If Not ExInner.InnerException Is Nothing AndAlso ExInner.InnerException.GetType().Name = "COMException" Then
					' This code is treated as "already a member" for the local group. The domain
					' group adds below use a different code.
					If CType(ExInner.InnerException, System.Runtime.InteropServices.COMException).ErrorCode = -2147023518 Then
						' Both this branch and success use Exit For, so no sleep follows them.
						' Only the retryable branch below waits before the next pass.
						outputLog.AppendLine("  Already a member.  Done.")
						Log.AddText("Already a member.  Done.", True, "InitialiseDirectory")
						Exit For
					Else
						' On passes 1 to 59 a retryable error sleeps one second and loops. On pass
						' 60 a warning is written instead, and the loop ends by itself. For
						' example, errors on passes 1 and 2 and success on pass 3 cost two seconds
						' of sleep.
						If index = 60 Then
							outputLog.AppendLine(String.Format("  Warning: {0}{1}", ExInner.InnerException.Message, ControlChars.CrLf))
							Log.AddText(String.Format("Warning: {0}{1}", ExInner, ControlChars.CrLf), True, "InitialiseDirectory")
						Else
							' Each retry sleep is logged with its pass number, so Log shows how
							' many seconds the local add waited before it succeeded or gave up.
							Log.AddText(String.Format("Sleeping for 1 second ({0})", index), True, "InitialiseDirectory")
							Thread.Sleep(1000)
						End If
					End If
				Else
					' An error whose InnerException is missing, or is not named exactly
					' COMException, is reported once and the loop is left at once. Like the
					' warning after 60 passes, it does not stop the method.
					outputLog.AppendLine(String.Format("  Error: {0}{1}", (ex).Message, ControlChars.CrLf))
					Log.AddText(String.Format("Error: {0}{1}", ex, ControlChars.CrLf), True, "InitialiseDirectory")
					Exit For
				End If
			End Try
		Next

		Log.AddText("Creating New User from logged on context.", True, "InitialiseDirectory")
		' The current Windows account is added to the new administrators group. Every failure here
		' is logged only and the run continues.
		Using newUser As New User(WindowsIdentity.GetCurrent.Name)
			' The account name is passed as WindowsIdentity gives it, which for a domain login is
			' the DOMAIN\account form. GetCurrent is called again for each message, and every call
			' names the same process account.
			Try
				outputLog.Append(String.Format("- Adding {0} to {1} group...", WindowsIdentity.GetCurrent.Name, DirectoryGroups.Administrators))
				Log.AddText(String.Format("Adding {0} to {1} group...", WindowsIdentity.GetCurrent.Name, DirectoryGroups.Administrators), True, "InitialiseDirectory")
				' The member is given as the LDAP path of the user's directory entry, added to the
				' LDAP-bound group settled above. This is a domain membership, separate from the
				' WinNT-path add to the local group. Unlike that step, it is tried once with no
				' retry.
				adsFenrirexAdministratorsGroup.Invoke("Add", New Object() {GetUserDirectoryEntry(newUser, "", "").Path})
				outputLog.AppendLine("  Done.")
				Log.AddText("Done.", True, "InitialiseDirectory")
			Catch ex As Exception
				' As with the local add, Invoke wraps the directory error, so the inner
				' exception's type name picks the branch. Here the name must be exactly
				' DirectoryServicesCOMException. A plain COMException goes to the error branch
				' below.
				If Not ex.InnerException Is Nothing AndAlso ex.InnerException.GetType().Name = "DirectoryServicesCOMException" Then
					' The same code the container steps read as "already exists" is read here as
					' "already a member".
					If CType(ex.InnerException, System.DirectoryServices.DirectoryServicesCOMException).ErrorCode = -2147019886 Then
						' Already-member writes the same Done text as a real add, so outputLog
						' does not say whether the account was newly added.
						outputLog.AppendLine("  Already a member.  Done.")
						Log.AddText("Already a member.  Done.", True, "InitialiseDirectory")
					Else
						outputLog.AppendLine(String.Format("  Warning: {0}{1}", ex.InnerException.Message, ControlChars.CrLf))
						Log.AddText(String.Format("Warning: {0}{1}", ex, ControlChars.CrLf), True, "InitialiseDirectory")
					End If
				Else
					' Errors without a matching inner exception are logged with the outer message
					' only. The method goes on to the operators group either way.
					outputLog.AppendLine(String.Format("  Error: {0}{1}", (ex).Message, ControlChars.CrLf))
					Log.AddText(String.Format("Error: {0}{1}", ex, ControlChars.CrLf), True, "InitialiseDirectory")
				End If
			End Try
		End Using

		Log.AddText(String.Format("Operators GUID: {0}", globalSettings.GUIDOperators), True, "InitialiseDirectory")
		' The operators group goes through the same GUID lookup, creation, fallback and SID read
		' as the administrators group, using GUIDOperators in place of GUIDAdministrators. Neither
		' membership step that followed the administrators group is repeated for it.
		If Not (String.IsNullOrEmpty(globalSettings.GUIDOperators)) Then
			Try
				outputLog.Append(String.Format("- Searching for the {0} group...", DirectoryGroups.Operators))
				Log.AddText(String.Format("Searching for the {0} group...", DirectoryGroups.Operators), True, "InitialiseDirectory")
				adsSearch = _domainControllerManager.GetDomainSearcher(primaryDomain, "")
				adsSearch.SearchScope = SearchScope.Subtree
				adsSearch.PropertyNamesOnly = True
				' As with administrators, a stored GUID that New Guid cannot parse throws here.
				' The run then returns False instead of recreating the group.
				adsSearch.Filter = (String.Format("(&(objectClass=group)(objectGUID={0}))", ActiveDirectoryTools.GetLDAPFilterStringFromGUID(New Guid(globalSettings.GUIDOperators))))
				Log.AddText(String.Format("Search Filter: {0}", adsSearch.Filter), True, "InitialiseDirectory")
				adsSearchResult = adsSearch.FindOne
				Log.AddText(String.Format("Search Result exists: {0}", (Not (adsSearchResult Is Nothing))), True, "InitialiseDirectory")
				If adsSearchResult Is Nothing Then
					globalSettings.GUIDOperators = String.Empty
					outputLog.AppendLine()
					outputLog.AppendLine("  Warning: The previously saved group could not be found. A new group will be created.")
					Log.AddText("Warning: The previously saved group could not be found. A new group will be created.", True, "InitialiseDirectory")
				Else
					adsFenrirexOperatorsGroup = adsSearchResult.GetDirectoryEntry
					outputLog.AppendLine()
					outputLog.AppendLine(String.Format("  Group found at: {0}", adsFenrirexOperatorsGroup.Path.Split("/"c)(adsFenrirexOperatorsGroup.Path.Split("/"c).Length - 1)))
					Log.AddText(String.Format("Fenrirex Operators Group Path: {0}", adsFenrirexOperatorsGroup.Path), True, "InitialiseDirectory")
				End If
				outputLog.AppendLine("  Done.")
				Log.AddText("Done.", True, "InitialiseDirectory")
			Catch ex As Exception
				outputLog.AppendLine(String.Format("  Error: {0}{1}", (ex).Message, ControlChars.CrLf))
				Log.AddText(String.Format("Error: {0}{1}", ex, ControlChars.CrLf), True, "InitialiseDirectory")
				Log.AddText("Return False", True, "InitialiseDirectory")
				Return False
			End Try
		End If
		If String.IsNullOrEmpty(globalSettings.GUIDOperators) Then
			Try
				outputLog.Append(String.Format("- Creating the {0} group...", DirectoryGroups.Operators))
				Log.AddText(String.Format("Creating the {0} group...", DirectoryGroups.Operators), True, "InitialiseDirectory")
				' The group is created in the same Users container found at the start. The Users
				' search is not repeated for the second or third group.
				adsFenrirexOperatorsGroup = adsUsers.Children.Add(String.Format("CN={0}", DirectoryGroups.Operators), "group")
				adsFenrirexOperatorsGroup.Properties("sAMAccountName").Add(DirectoryGroups.Operators)
				adsFenrirexOperatorsGroup.Properties("groupType").Add("-2147483640") 'GroupTypeFlags.ADS_GROUP_TYPE_SECURITY_ENABLED + GroupTypeFlags.ADS_GROUP_TYPE_GLOBAL_GROUP
				adsFenrirexOperatorsGroup.CommitChanges()
				' Each creation counts the domain controllers again and waits on its own. In a
				' domain with more than one controller, creating all three groups adds 3 × 5 = 15
				' seconds of waiting. A group found by its GUID adds none.
				If _domainControllerManager.GetAllDCs(False, primaryDomain).Count > 1 Then
					Log.AddText("Sleeping for 5 seconds to allow for replication", True, "InitialiseDirectory")
					Thread.Sleep(5000)
				End If
				Log.AddText("Group created", True, "InitialiseDirectory")
				globalSettings.GUIDOperators = adsFenrirexOperatorsGroup.Guid.ToString
				Log.AddText(String.Format("New Operators GUID: {0}", globalSettings.GUIDOperators), True, "InitialiseDirectory")
			Catch ex As UnauthorizedAccessException
				outputLog.AppendLine(String.Format("  Unable to create {0} group.", DirectoryGroups.Operators))
				Log.AddText(String.Format("Unable to create {0} group.{1}", DirectoryGroups.Operators, ControlChars.CrLf), True, "InitialiseDirectory")
				outputLog.AppendLine(String.Format("  Error: {0}{1}", (ex).Message, ControlChars.CrLf))
				Log.AddText(String.Format("Error: {0}{1}", ex, ControlChars.CrLf), True, "InitialiseDirectory")
				Log.AddText("Return False", True, "InitialiseDirectory")
				Return False
			Catch ex As Exception
				Try
					outputLog.AppendLine()
					outputLog.AppendLine(String.Format("  Loading existing {0} group...", DirectoryGroups.Operators))
					Log.AddText(String.Format("Loading existing {0} group...", DirectoryGroups.Operators), True, "InitialiseDirectory")
					adsSearch = _domainControllerManager.GetDomainSearcher(primaryDomain, "")
					adsSearch.SearchScope = SearchScope.Subtree
					adsSearch.PropertyNamesOnly = True
					adsSearch.Filter = (String.Format("(&(objectClass=group)(CN={0}))", DirectoryGroups.Operators))
					Log.AddText(String.Format("Search Filter: {0}", adsSearch.Filter), True, "InitialiseDirectory")
					adsSearchResult = adsSearch.FindOne
					Log.AddText(String.Format("Search Result exists: {0}", (Not (adsSearchResult Is Nothing))), True, "InitialiseDirectory")
					adsFenrirexOperatorsGroup = adsSearchResult.GetDirectoryEntry
					globalSettings.GUIDOperators = adsFenrirexOperatorsGroup.Guid.ToString
					Log.AddText(String.Format("Operators GUID: {0}", globalSettings.GUIDOperators), True, "InitialiseDirectory")
				Catch exx As Exception
					outputLog.AppendLine(String.Format("  Unable to locate the existing {0} group.", DirectoryGroups.Operators))
					outputLog.AppendLine(String.Format("  Error: {0}{1}", (exx).Message, ControlChars.CrLf))
					Log.AddText(String.Format("Error: {0}{1}", exx, ControlChars.CrLf), True, "InitialiseDirectory")
					Log.AddText("Return False", True, "InitialiseDirectory")
					Return False
				End Try
			Finally
				outputLog.AppendLine("  Done.")
				Log.AddText("Done.", True, "InitialiseDirectory")
			End Try
		End If
		Try
			' This is the same SID read as for administrators: the objectSID byte array is parsed
			' from offset 0. Any failure returns False before the servers group is touched.
			sidFenrirexOperators = New SecurityIdentifier(CType(adsFenrirexOperatorsGroup.Properties("objectSID").Value, Byte()), 0)
		Catch ex As Exception
			outputLog.AppendLine(String.Format("  Unable to retrieve SID for {0} group.", DirectoryGroups.Operators))
			Log.AddText(String.Format("Unable to retrieve SID for {0} group.", DirectoryGroups.Operators), True, "InitialiseDirectory")
			outputLog.AppendLine(String.Format("  Error: {0}{1}", (ex).Message, ControlChars.CrLf))
			Log.AddText(String.Format("Error: {0}{1}", ex, ControlChars.CrLf), True, "InitialiseDirectory")
			Log.AddText("Return False", True, "InitialiseDirectory")
			Return False
		End Try

		Log.AddText(String.Format("Servers GUID: {0}", globalSettings.GUIDServers), True, "InitialiseDirectory")
		' The servers group follows the same stages again. Its entry is kept in
		' adsAuthenticationServersGroup and its GUID in GUIDServers. The SID becomes
		' serversAccessRule, and the GUID is later passed to AddComputerToServersGroupAD.
		If Not (String.IsNullOrEmpty(globalSettings.GUIDServers)) Then
			Try
				outputLog.Append(String.Format("- Searching for the {0} group...", DirectoryGroups.Servers))
				Log.AddText(String.Format("Searching for the {0} group...", DirectoryGroups.Servers), True, "InitialiseDirectory")
				adsSearch = _domainControllerManager.GetDomainSearcher(primaryDomain, "")
				adsSearch.SearchScope = SearchScope.Subtree
				adsSearch.PropertyNamesOnly = True
				adsSearch.Filter = (String.Format("(&(objectClass=group)(objectGUID={0}))", ActiveDirectoryTools.GetLDAPFilterStringFromGUID(New Guid(globalSettings.GUIDServers))))
				Log.AddText(String.Format("Search Filter: {0}", adsSearch.Filter), True, "InitialiseDirectory")
				adsSearchResult = adsSearch.FindOne
				Log.AddText(String.Format("Search Result exists: {0}", (Not (adsSearchResult Is Nothing))), True, "InitialiseDirectory")
				If adsSearchResult Is Nothing Then
					globalSettings.GUIDServers = String.Empty
					outputLog.AppendLine()
					outputLog.AppendLine("  Warning: The previously saved group could not be found. A new group will be created.")
					Log.AddText("Warning: The previously saved group could not be found. A new group will be created.", True, "InitialiseDirectory")
				Else
					adsAuthenticationServersGroup = adsSearchResult.GetDirectoryEntry
					outputLog.AppendLine()
					outputLog.AppendLine(String.Format("  Group found at: {0}", adsAuthenticationServersGroup.Path.Split("/"c)(adsAuthenticationServersGroup.Path.Split("/"c).Length - 1)))
					Log.AddText(String.Format("Fenrirex Servers Group Path: {0}", adsAuthenticationServersGroup.Path), True, "InitialiseDirectory")
				End If
				outputLog.AppendLine("  Done.")
				Log.AddText("Done.", True, "InitialiseDirectory")
			Catch ex As Exception
				outputLog.AppendLine(String.Format("  Error: {0}{1}", (ex).Message, ControlChars.CrLf))
				Log.AddText(String.Format("Error: {0}{1}", ex, ControlChars.CrLf), True, "InitialiseDirectory")
				Log.AddText("Return False", True, "InitialiseDirectory")
				Return False
			End Try
		End If
		If String.IsNullOrEmpty(globalSettings.GUIDServers) Then
			Try
				outputLog.Append(String.Format("- Creating the {0} group...", DirectoryGroups.Servers))
				Log.AddText(String.Format("Creating the {0} group...", DirectoryGroups.Servers), True, "InitialiseDirectory")
				adsAuthenticationServersGroup = adsUsers.Children.Add(String.Format("CN={0}", DirectoryGroups.Servers), "group")
				adsAuthenticationServersGroup.Properties("sAMAccountName").Add(DirectoryGroups.Servers)
				adsAuthenticationServersGroup.Properties("groupType").Add("-2147483640") 'GroupTypeFlags.ADS_GROUP_TYPE_SECURITY_ENABLED + GroupTypeFlags.ADS_GROUP_TYPE_GLOBAL_GROUP
				adsAuthenticationServersGroup.CommitChanges()
				If _domainControllerManager.GetAllDCs(False, primaryDomain).Count > 1 Then
					Log.AddText("Sleeping for 5 seconds to allow for replication", True, "InitialiseDirectory")
					Thread.Sleep(5000)
				End If
				Log.AddText("Group created", True, "InitialiseDirectory")
				globalSettings.GUIDServers = adsAuthenticationServersGroup.Guid.ToString
				Log.AddText(String.Format("New Servers GUID: {0}", globalSettings.GUIDServers), True, "InitialiseDirectory")
			Catch ex As UnauthorizedAccessException
				outputLog.AppendLine(String.Format("  Unable to create {0} group.", DirectoryGroups.Servers))
				Log.AddText(String.Format("Unable to create {0} group.{1}", DirectoryGroups.Servers, ControlChars.CrLf), True, "InitialiseDirectory")
				' This branch uses Append with two CrLf pairs where the other groups use
				' AppendLine with one. AppendLine adds CrLf on Windows, so the text written is the
				' same.
				outputLog.Append(String.Format("  Error: {0}{1}{2}", ex.Message, ControlChars.CrLf, ControlChars.CrLf))
				Log.AddText(String.Format("Error: {0}{1}", ex, ControlChars.CrLf), True, "InitialiseDirectory")
				Log.AddText("Return False", True, "InitialiseDirectory")
				Return False
			Catch ex As Exception
				Try
					outputLog.AppendLine()
					outputLog.AppendLine(String.Format("  Loading existing {0} group...", DirectoryGroups.Servers))
					Log.AddText(String.Format("Loading existing {0} group...", DirectoryGroups.Servers), True, "InitialiseDirectory")
					adsSearch = _domainControllerManager.GetDomainSearcher(primaryDomain, "")
					adsSearch.SearchScope = SearchScope.Subtree
					adsSearch.PropertyNamesOnly = True
					adsSearch.Filter = (String.Format("(&(objectClass=group)(CN={0}))", DirectoryGroups.Servers))
					Log.AddText(String.Format("Search Filter: {0}", adsSearch.Filter), True, "InitialiseDirectory")
					adsSearchResult = adsSearch.FindOne
					Log.AddText(String.Format("Search Result exists: {0}", (Not (adsSearchResult Is Nothing))), True, "InitialiseDirectory")
					adsAuthenticationServersGroup = adsSearchResult.GetDirectoryEntry
					globalSettings.GUIDServers = adsAuthenticationServersGroup.Guid.ToString
					Log.AddText(String.Format("Servers GUID: {0}", globalSettings.GUIDServers), True, "InitialiseDirectory")
				Catch exx As Exception
					outputLog.AppendLine(String.Format("  Unable to locate the existing {0} group.", DirectoryGroups.Servers))
					outputLog.AppendLine(String.Format("  Error: {0}{1}", (exx).Message, ControlChars.CrLf))
					Log.AddText(String.Format("Error: {0}{1}", exx, ControlChars.CrLf), True, "InitialiseDirectory")
					Log.AddText("Return False", True, "InitialiseDirectory")
					Return False
				End Try
			Finally
				outputLog.AppendLine("  Done.")
				Log.AddText("Done.", True, "InitialiseDirectory")
			End Try
		End If
		Try
			sidAuthenticationServers = New SecurityIdentifier(CType(adsAuthenticationServersGroup.Properties("objectSID").Value, Byte()), 0)
		Catch ex As Exception
			outputLog.AppendLine(String.Format("  Unable to retrieve SID for {0} group.{1}", DirectoryGroups.Servers, ControlChars.CrLf))
			Log.AddText(String.Format("Unable to retrieve SID for {0} group.", DirectoryGroups.Servers), True, "InitialiseDirectory")
			outputLog.AppendLine(String.Format("  Error: {0}{1}", (ex).Message, ControlChars.CrLf))
			Log.AddText(String.Format("Error: {0}{1}", ex, ControlChars.CrLf), True, "InitialiseDirectory")
			Log.AddText("Return False", True, "InitialiseDirectory")
			Return False
		End Try

		outputLog.AppendLine("- Adding Authenticatin Server Groups to Builtin Administrators group in domains...")
		Log.AddText("Adding Authenticatin Server Groups to Builtin Administrators group in domains...", True, "InitialiseDirectory")
		' Every domain known to the manager is processed, and a failure in one domain never stops
		' the others.
		Dim domains As List(Of String) = _domainControllerManager.DomainDnsNames
		' Each domain in the list is handled in turn. A domain that uses the full 60-pass budget
		' in both loops below sleeps one second per pass in each, about two minutes in all, before
		' the next domain starts.
		For Each domain As String In domains
			Log.AddText(String.Format("Working on domain: {0}", domain), True, "InitialiseDirectory")
			Try
				' Each domain gets its own searcher built for that domain's name. After the loop,
				' the shared adsSearch holds the searcher of the last domain in the list.
				adsSearch = _domainControllerManager.GetDomainSearcher(domain, "")
				adsSearch.SearchScope = SearchScope.Subtree
				adsSearch.PropertyNamesOnly = True
				' Searches by objectSID rather than by name, so the lookup does not depend on the
				' group's display name.
				adsSearch.Filter = "(&(objectClass=group)(objectSID=\01\02\00\00\00\00\00\05\20\00\00\00\20\02\00\00))"
				Log.AddText(String.Format("Search Filter: {0}", adsSearch.Filter), True, "InitialiseDirectory")
				adsSearchResult = adsSearch.FindOne
				Log.AddText(String.Format("Search Result exists: {0}", (Not (adsSearchResult Is Nothing))), True, "InitialiseDirectory")
			Catch ex As Exception
				' With no result, both membership loops below are skipped for this domain. A
				' search that returns Nothing without throwing also skips them, with only the Log
				' line recording it.
				adsSearchResult = Nothing
				outputLog.AppendLine(String.Format("  Unable to find the Builtin Administrators group in domain {0} .", domain))
				outputLog.AppendLine(String.Format("  NB: Manually add the Authenticatin Server Groups to the Builtin Administrators group in the {0} domain.{1}", domain, ControlChars.CrLf))
			End Try
			' boolAdded is the stop flag for the loop below, and intIndex counts only retryable
			' failures. A success, an already-member reply, access denied, or an error taking the
			' final Else branch ends the loop on the pass where it happens.
			Dim boolAdded As Boolean = False
			Dim intIndex As Integer = 0
			' Retries only on a DirectoryServicesCOMException that is not already-member, up to 60
			' attempts. The one-second sleep runs after every pass, including the successful one.
			While Not boolAdded AndAlso Not (adsSearchResult Is Nothing)
				Try
					If Not (adsSearchResult Is Nothing) Then
						' The domain group is added by its LDAP path, unlike the WinNT path used
						' for the local group.
						Using adsBuiltinAdministrators As DirectoryEntry = adsSearchResult.GetDirectoryEntry
							' A fresh entry for the domain's Builtin Administrators group is bound
							' from the same search result on every pass and released by Using. A
							' retry never reuses an entry from a failed pass.
							adsBuiltinAdministrators.Invoke("Add", New Object() {adsFenrirexAdministratorsGroup.Path})
						End Using
						outputLog.AppendLine(String.Format("  {0}  {1} Done.", domain, DirectoryGroups.Administrators))
						Log.AddText(String.Format("{0}  {1} Done.", domain, DirectoryGroups.Administrators), True, "InitialiseDirectory")
						boolAdded = True
					End If
				Catch ex As Exception
					Try
						If Not ex.InnerException Is Nothing AndAlso ex.InnerException.GetType().Name = "DirectoryServicesCOMException" Then
							If CType(ex.InnerException, System.DirectoryServices.DirectoryServicesCOMException).ErrorCode = -2147019886 Then
								outputLog.AppendLine(String.Format("  {0}  {1} already a member.  Done.", domain, DirectoryGroups.Administrators))
								Log.AddText(String.Format("{0}  {1} already a member.  Done.", domain, DirectoryGroups.Administrators), True, "InitialiseDirectory")
								boolAdded = True
							Else
								' Each retryable failure adds one. With failures on passes 1 to
								' 60, the sixtieth sets the stop flag. Because the sleep follows
								' every pass, this domain spends about 60 seconds in this loop.
								intIndex += 1
								If intIndex = 60 Then
									outputLog.AppendLine(String.Format("  NB: The {0} group could not be added to the Builtin Administrators group in the {1} domain at this time.", DirectoryGroups.Administrators, domain))
									Log.AddText(String.Format("NB: The {0} group could not be added to the Builtin Administrators group in the {1} domain at this time.", DirectoryGroups.Administrators, domain), True, "InitialiseDirectory")
									' Setting boolAdded here means "stop retrying", not success.
									' The message above tells the user the membership is still
									' missing.
									boolAdded = True
								End If
							End If
						ElseIf Not ex.InnerException Is Nothing AndAlso ex.InnerException.GetType().Name = "UnauthorizedAccessException" Then
							' Access denied in one domain stops only this group's loop there. The
							' servers loop below still runs for the same domain, and the next
							' domain is still tried.
							outputLog.AppendLine(String.Format("  {0}  *** Access Denied. ***", domain))
							Log.AddText(String.Format("{0}  *** Access Denied. ***", domain), True, "InitialiseDirectory")
							boolAdded = True
						Else
							' Any other error is reported once and ends the retries for this group
							' in this domain. outputLog gets its message, and Log gets the full
							' exception.
							outputLog.AppendLine(String.Format("  {0} {1} Error: {2}", domain, DirectoryGroups.Administrators, ex.Message))
							Log.AddText(String.Format("{0} {1} Error: {2}", domain, DirectoryGroups.Administrators, ex), True, "InitialiseDirectory")
							boolAdded = True
						End If
					Catch ex1 As Exception
						outputLog.AppendLine(String.Format("  NB: The {0} group must be manually added to the Builtin Administrators group in the {1} domain.", DirectoryGroups.Administrators, domain))
						Log.AddText(String.Format("NB: The {0} group must be manually added to the Builtin Administrators group in the {1} domain.", DirectoryGroups.Administrators, domain), True, "InitialiseDirectory")
						Log.AddText(String.Format("Error: {0}", ex1), True, "InitialiseDirectory")
					End Try
				End Try
				Log.AddText("Sleeping 1 second to allow for directory changes to take effect", True, "InitialiseDirectory")
				Thread.Sleep(1000)
			End While
			' Both flags are reset so the servers group gets its own 60-attempt budget against the
			' same search result.
			boolAdded = False
			intIndex = 0
			' This is the same loop for the servers group, run against the same Builtin
			' Administrators search result with its own 60-pass budget. Its outcome does not
			' depend on whether the administrators group was added.
			While Not boolAdded AndAlso Not (adsSearchResult Is Nothing)
				Try
					If Not (adsSearchResult Is Nothing) Then
						Using adsBuiltinAdministrators As DirectoryEntry = adsSearchResult.GetDirectoryEntry
							adsBuiltinAdministrators.Invoke("Add", New Object() {adsAuthenticationServersGroup.Path})
						End Using
						outputLog.AppendLine(String.Format("  {0}  {1} Done.", domain, DirectoryGroups.Servers))
						Log.AddText(String.Format("{0}  {1} Done.", domain, DirectoryGroups.Servers), True, "InitialiseDirectory")
						boolAdded = True
					End If
				Catch ex As Exception
					Try
						If Not ex.InnerException Is Nothing AndAlso ex.InnerException.GetType().Name = "DirectoryServicesCOMException" Then
							If CType(ex.InnerException, System.DirectoryServices.DirectoryServicesCOMException).ErrorCode = -2147019886 Then
								outputLog.AppendLine(String.Format("  {0}  {1} already a member.  Done.", domain, DirectoryGroups.Servers))
								Log.AddText(String.Format("{0}  {1} already a member.  Done.", domain, DirectoryGroups.Servers), True, "InitialiseDirectory")
								boolAdded = True
							Else
								intIndex += 1
								If intIndex = 60 Then
									outputLog.AppendLine(String.Format("  NB: The {0} group could not be added to the Builtin Administrators group in the {1} domain at this time.", DirectoryGroups.Servers, domain))
									Log.AddText(String.Format("NB: The {0} group could not be added to the Builtin Administrators group in the {1} domain at this time.", DirectoryGroups.Servers, domain), True, "InitialiseDirectory")
									boolAdded = True
								End If
							End If
						ElseIf Not ex.InnerException Is Nothing AndAlso ex.InnerException.GetType().Name = "UnauthorizedAccessException" Then
							outputLog.AppendLine(String.Format("  {0}  *** Access Denied. ***", domain))
							Log.AddText(String.Format("{0}  *** Access Denied. ***", domain), True, "InitialiseDirectory")
							boolAdded = True
						Else
							outputLog.AppendLine(String.Format("  {0}  {1} Error: {2}{3}", domain, DirectoryGroups.Servers, ex.Message, ControlChars.CrLf))
							Log.AddText(String.Format("{0} {1} Error: {2}", domain, DirectoryGroups.Servers, ex), True, "InitialiseDirectory")
							boolAdded = True
						End If
					Catch ex1 As Exception
						outputLog.AppendLine(String.Format("  NB: The {0} group must be manually added to the Builtin Administrators group in the {1} domain.", DirectoryGroups.Servers, domain))
						Log.AddText(String.Format("NB: The {0} group must be manually added to the Builtin Administrators group in the {1} domain.", DirectoryGroups.Servers, domain), True, "InitialiseDirectory")
						Log.AddText(String.Format("Error: {0}", ex1), True, "InitialiseDirectory")
					End Try
				End Try
				Log.AddText("Sleeping 1 second to allow for directory changes to take effect", True, "InitialiseDirectory")
				Thread.Sleep(1000)
			End While
		Next

		outputLog.AppendLine("- Creating Authentication Server storage...")
		Log.AddText("Creating Authentication Server storage...", True, "InitialiseDirectory")

		Try
			' One searcher serves both the legacy-container cleanup and the System lookup. Only
			' its Filter changes between the two FindOne calls, so the scope and PropertyNamesOnly
			' settings carry over.
			adsSearch = _domainControllerManager.GetDomainSearcher(primaryDomain, "")
			adsSearch.SearchScope = SearchScope.Subtree
			adsSearch.PropertyNamesOnly = True

			'Cleanup existing Fenrirex External container
			adsSearch.Filter = ("(&(objectClass=container)(CN=Fenrirex External))")
			adsSearchResult = adsSearch.FindOne
			' When no legacy container exists, the cleanup is skipped without any message. Its
			' absence is not an error.
			If Not (adsSearchResult Is Nothing) Then
				Log.AddText("Cleanup legacy 'Fenrirex External' container...", True, "InitialiseDirectory")
				' The legacy container entry is released by Using when the cleanup ends, whether
				' or not it was removed.
				Using adsExternalContainer As DirectoryEntry = adsSearchResult.GetDirectoryEntry
					Try
						' Enumerating Children yields a new DirectoryEntry per child, and each is
						' disposed at once because only the count is needed. For example, three
						' leftover children leave intCount at 3, keep the container, and produce a
						' message naming 3.
						Dim adsChildren As DirectoryEntries = adsExternalContainer.Children
						Dim intCount As Integer = 0
						For Each adsChild As DirectoryEntry In adsChildren
							intCount += 1
							adsChild.Dispose()
						Next
						Log.AddText(String.Format("Number of children: {0}", intCount), True, "InitialiseDirectory")
						If intCount = 0 Then
							' The empty container is deleted through its parent's Children
							' collection. That call removes it from the directory straight away,
							' without a separate CommitChanges.
							adsExternalContainer.Parent.Children.Remove(adsExternalContainer)
						Else
							outputLog.AppendLine(String.Format("  Error: Unable to remove 'Fenrirex External' container as it contains {0} legacy Realms which must be removed manually.{1}", intCount, ControlChars.CrLf))
							Log.AddText("Error: Container is not empty.", True, "InitialiseDirectory")
						End If
					Catch ex As Exception
						' A failure while counting or removing is caught here and only reported.
						' An exception from the legacy search itself lies outside this inner Try,
						' so it falls to the outer Catch, which reports a missing System container
						' and returns False.
						outputLog.AppendLine(String.Format("  Error: Unable to remove Fenrirex External container. This must be removed manually.{0}", ControlChars.CrLf))
						Log.AddText(String.Format("Error: {0}", ex), True, "InitialiseDirectory")
					End Try
				End Using
			End If

			Log.AddText("Locating System container...", True, "InitialiseDirectory")
			adsSearch.Filter = ("(&(objectClass=container)(CN=System))")
			Log.AddText(String.Format("Search Filter: {0}", adsSearch.Filter), True, "InitialiseDirectory")
			adsSearchResult = adsSearch.FindOne
			Log.AddText(String.Format("Search Result exists: {0}", (Not (adsSearchResult Is Nothing))), True, "InitialiseDirectory")

			' The first container named System in a subtree search of the primary domain is used.
			' A missing one makes GetDirectoryEntry throw and the method returns False.
			adsSystem = adsSearchResult.GetDirectoryEntry
		Catch ex As Exception
			outputLog.AppendLine(String.Format("  Unable to locate the System container.{0}  Error: {1}", ControlChars.CrLf, ex.Message))
			Log.AddText(String.Format("Unable to locate the System container.{0}  Error: {1}", ControlChars.CrLf, ex), True, "InitialiseDirectory")
			Log.AddText("Return False", True, "InitialiseDirectory")
			Return False
		End Try

		' Create-or-find pattern, repeated for each container and connection point below. Access
		' denied returns False at once. Any DirectoryServicesCOMException, whether already-exists
		' or not, falls through to a lookup, and only a failed lookup returns False. Other
		' exception types are not caught and leave the method.
		Try
			Log.AddText("Creating ""CN=Fenrirex"" container", True, "InitialiseDirectory")
			' CN=Fenrirex is created directly under the System container found above. Its entry
			' becomes the parent of every object created after this point.
			adsContainer = adsSystem.Children.Add("CN=Fenrirex", "container")
			' CommitChanges writes the new container. On a rerun, this is the call that fails with
			' the code the Catch below reads as already exists.
			adsContainer.CommitChanges()
			Log.AddText("Created ""CN=Fenrirex"" container", True, "InitialiseDirectory")
		Catch ex As UnauthorizedAccessException
			outputLog.AppendLine("  Unable to create Fenrirex container.")
			Log.AddText("Unable to create Fenrirex container.", True, "InitialiseDirectory")
			outputLog.AppendLine(String.Format("  Error: {0}{1}", (ex).Message, ControlChars.CrLf))
			Log.AddText(String.Format("Error: {0}{1}", ex, ControlChars.CrLf), True, "InitialiseDirectory")
			Log.AddText("Return False", True, "InitialiseDirectory")
			Return False
		Catch ex As DirectoryServicesCOMException
			If ex.ErrorCode = -2147019886 Then
				outputLog.AppendLine("  ""CN=Fenrirex"" already exists.")
				Log.AddText("""CN=Fenrirex"" already exists.", True, "InitialiseDirectory")
			Else
				outputLog.AppendLine(String.Format("  Error: ""CN=Fenrirex"" {0}", ex.Message))
				Log.AddText(String.Format("Error: ""CN=Fenrirex"" {0}", ex), True, "InitialiseDirectory")
			End If
			Try
				' Children.Find binds the existing child by relative name under adsSystem and
				' throws if there is none. That throw is what turns a failed creation into a False
				' result here.
				adsContainer = adsSystem.Children.Find("CN=Fenrirex")
			Catch exx As Exception
				outputLog.AppendLine(String.Format("  Unable to locate the Fenrirex container.{0}  Error: {1}{2}", ControlChars.CrLf, exx.Message, ControlChars.CrLf))
				Log.AddText(String.Format("Unable to locate the Fenrirex container.{0}  Error: {1}{2}", ControlChars.CrLf, exx, ControlChars.CrLf), True, "InitialiseDirectory")
				Log.AddText("Return False", True, "InitialiseDirectory")
				Return False
			End Try
		End Try

		' From here adsSystem means CN=Fenrirex, so the next Children.Add and Find calls work
		' under it.
		adsSystem = adsContainer
		Try
			Log.AddText(String.Format("Creating ""CN={0}"" container", RealmsContainerName), True, "InitialiseDirectory")
			' The realms container is created under CN=Fenrirex and kept in
			' adsFenrirexServersContainer. That variable is not reassigned later, so the
			' access-rule step secures this same entry.
			adsFenrirexServersContainer = adsSystem.Children.Add(String.Format("CN={0}", RealmsContainerName), "container")
			adsFenrirexServersContainer.CommitChanges()
			Log.AddText(String.Format("Created ""CN={0}"" container", RealmsContainerName), True, "InitialiseDirectory")
		Catch ex As UnauthorizedAccessException
			outputLog.AppendLine(String.Format("  Unable to create {0} container.", RealmsContainerName))
			Log.AddText(String.Format("Unable to create {0} container.", RealmsContainerName), True, "InitialiseDirectory")
			outputLog.AppendLine(String.Format("  Error: {0}{1}", ex.Message, ControlChars.CrLf))
			Log.AddText(String.Format("Error: {0}{1}", ex, ControlChars.CrLf), True, "InitialiseDirectory")
			Log.AddText("Return False", True, "InitialiseDirectory")
			Return False
		Catch ex As DirectoryServicesCOMException
			If ex.ErrorCode = -2147019886 Then
				outputLog.AppendLine(String.Format("  ""CN={0}"" already exists.", RealmsContainerName))
				Log.AddText(String.Format("""CN={0}"" already exists.", RealmsContainerName), True, "InitialiseDirectory")
			Else
				outputLog.AppendLine(String.Format("  Error: ""CN={0}"" {1}", RealmsContainerName, ex.Message))
				Log.AddText(String.Format("Error: ""CN={0}"" {1}", RealmsContainerName, ex), True, "InitialiseDirectory")
			End If
			Try
				adsFenrirexServersContainer = adsSystem.Children.Find(String.Format("CN={0}", RealmsContainerName))
			Catch exx As Exception
				outputLog.AppendLine(String.Format("  Unable to locate existing {0} Container.{1}  Error: {2}{3}", RealmsContainerName, ControlChars.CrLf, exx.Message, ControlChars.CrLf))
				Log.AddText(String.Format("Unable to locate existing {0} Container.{1}  Error: {2}{3}", RealmsContainerName, ControlChars.CrLf, exx, ControlChars.CrLf), True, "InitialiseDirectory")
				Log.AddText("Return False", True, "InitialiseDirectory")
				Return False
			End Try
		End Try

		Try
			Log.AddText("Creating ""CN=Authentication Server"" container", True, "InitialiseDirectory")
			' The Authentication Server container is also created under CN=Fenrirex, as a sibling
			' of the realms container, and adsContainer moves to it.
			adsContainer = adsSystem.Children.Add("CN=Authentication Server", "container")
			adsContainer.CommitChanges()
			Log.AddText("Created ""CN=Authentication Server"" container", True, "InitialiseDirectory")
		Catch ex As UnauthorizedAccessException
			outputLog.AppendLine("  Unable to create Authentication Server container.")
			Log.AddText("Unable to create Authentication Server container.", True, "InitialiseDirectory")
			outputLog.AppendLine(String.Format("  Error: {0}{1}", ex.Message, ControlChars.CrLf))
			Log.AddText(String.Format("Error: {0}{1}", ex, ControlChars.CrLf), True, "InitialiseDirectory")
			Log.AddText("Return False", True, "InitialiseDirectory")
			Return False
		Catch ex As DirectoryServicesCOMException
			If ex.ErrorCode = -2147019886 Then
				outputLog.AppendLine("  ""CN=Authentication Server,CN=Fenrirex"" already exists.")
				Log.AddText("""CN=Authentication Server,CN=Fenrirex"" already exists.", True, "InitialiseDirectory")
			Else
				outputLog.AppendLine(String.Format("  Error: ""CN=Authentication Server"" {0}", ex.Message))
				Log.AddText(String.Format("Error: ""CN=Authentication Server"" {0}", ex), True, "InitialiseDirectory")
			End If
			Try
				adsContainer = adsSystem.Children.Find("CN=Authentication Server")
			Catch exx As Exception
				outputLog.AppendLine(String.Format("  Unable to locate the Authentication Server container.{0}  Error: {1}{2}", ControlChars.CrLf, exx.Message, ControlChars.CrLf))
				Log.AddText(String.Format("Unable to locate the Authentication Server container.{0}  Error: {1}{2}", ControlChars.CrLf, exx, ControlChars.CrLf), True, "InitialiseDirectory")
				Log.AddText("Return False", True, "InitialiseDirectory")
				Return False
			End Try
		End Try

		' adsSystem now means the Authentication Server container, the parent of the three
		' connection points.
		adsSystem = adsContainer
		Try
			Log.AddText("Creating ""CN=Global Settings"" serviceConnectionPoint", True, "InitialiseDirectory")
			' The Global Settings connection point is created under the Authentication Server
			' container. On a rerun, CommitChanges fails with the already-exists code, and the
			' Find in the Catch binds the existing object instead.
			adsAuthenticationServerService = adsSystem.Children.Add("CN=Global Settings", "serviceConnectionPoint")
			' The keyword value is what the later keyword searches match on, so it must stay the
			' same as the value used to find this object.
			adsAuthenticationServerService.Properties("keywords").Add(GlobalSettingGuid)
			adsAuthenticationServerService.CommitChanges()
			Log.AddText("Created ""CN=Global Settings"" serviceConnectionPoint", True, "InitialiseDirectory")
			Dim resourceDE As DirectoryEntry = Nothing
			' Polls up to 60 times, one second apart, reloading the manager on each pass. Success
			' needs both the settings object and a primary domain name. Each failed lookup appends
			' an error line to outputLog, so a slow directory can add many lines. Running out of
			' attempts only warns.
			For index As Integer = 1 To 60
				_domainControllerManager.Load()
				Try
					' A throw here leaves resourceDE at its previous value.
					resourceDE = GetResourceDirectoryEntry(Resources.GlobalSettings)
				Catch ex As Exception
					outputLog.AppendLine(String.Format("  Error: {0}", ex.Message))
					Log.AddText(String.Format("Error: {0}", ex.Message), True, "InitialiseDirectory")
				End Try
				' The lookup result and the primary domain name must both be present on the same
				' pass. For example, if the object is found on pass 3, passes 1 and 2 each sleep
				' one second and Found is written on pass 3. A lookup that returns Nothing without
				' throwing writes nothing to outputLog.
				If resourceDE Is Nothing OrElse String.IsNullOrEmpty(_domainControllerManager.PrimaryDomainName) Then
					If index = 60 Then
						outputLog.AppendLine("  Warning: Global Settings object could not be located after 60 seconds.")
						Log.AddText("Warning: Global Settings object could not be located after 60 seconds.", True, "InitialiseDirectory")
					Else
						Log.AddText(String.Format("Sleeping for 1 second ({0})", index), True, "InitialiseDirectory")
						Thread.Sleep(1000)
					End If
				Else
					outputLog.AppendLine("  Found Global Settings object.")
					Log.AddText("Found Global Settings object.", True, "InitialiseDirectory")
					Exit For
				End If
			Next
			' This line is reached after the loop whether the object was found or the sixty-pass
			' warning was written. "Global Settings object Done." alone does not mean the lookup
			' succeeded.
			outputLog.AppendLine("  Global Settings object Done.")
			Log.AddText("Global Settings object Done.", True, "InitialiseDirectory")
		Catch ex As UnauthorizedAccessException
			outputLog.AppendLine("  Unable to create Global Settings Service Connection Point.")
			Log.AddText("Unable to create Global Settings Service Connection Point.", True, "InitialiseDirectory")
			outputLog.AppendLine(String.Format("  Error: {0}{1}", ex.Message, ControlChars.CrLf))
			Log.AddText(String.Format("Error: {0}{1}", ex, ControlChars.CrLf), True, "InitialiseDirectory")
			Log.AddText("Return False", True, "InitialiseDirectory")
			Return False
		Catch ex As DirectoryServicesCOMException
			If ex.ErrorCode = -2147019886 Then
				outputLog.AppendLine("  ""CN=Global Settings,CN=Authentication Server,CN=Fenrirex"" already exists.")
				Log.AddText("""CN=Global Settings,CN=Authentication Server,CN=Fenrirex"" already exists.", True, "InitialiseDirectory")
			Else
				outputLog.AppendLine(String.Format("  Error: ""CN=Global Settings""  {0}", ex.Message))
				Log.AddText(String.Format("Error: ""CN=Global Settings"" {0}", ex), True, "InitialiseDirectory")
			End If
			Try
				' An existing Global Settings object is found as a child of this container. The
				' two Hit objects below are instead found by a keyword search over the whole
				' primary domain.
				adsAuthenticationServerService = adsSystem.Children.Find("CN=Global Settings")
				outputLog.AppendLine("  Global Settings Service Connection Point located.")
				Log.AddText("Global Settings Service Connection Point located.", True, "InitialiseDirectory")
			Catch exx As Exception
				outputLog.AppendLine(String.Format("  Unable to locate existing Global Settings Service Connection Point.{0}  Error: {1}{2}", ControlChars.CrLf, exx.Message, ControlChars.CrLf))
				Log.AddText(String.Format("Unable to locate existing Global Settings Service Connection Point.{0}  Error: {1}{2}", ControlChars.CrLf, exx, ControlChars.CrLf), True, "InitialiseDirectory")
				Log.AddText("Return False", True, "InitialiseDirectory")
				Return False
			End Try
		End Try

		Try
			Log.AddText("Creating ""CN=Administrators Hit"" serviceConnectionPoint", True, "InitialiseDirectory")
			' The Administrators Hit connection point is created under the same Authentication
			' Server container, tagged with AdministratorHitGuid as its keywords value.
			adsAdministratorsHitService = adsSystem.Children.Add("CN=Administrators Hit", "serviceConnectionPoint")
			adsAdministratorsHitService.Properties("keywords").Add(AdministratorHitGuid)
			adsAdministratorsHitService.CommitChanges()
			Log.AddText("Created ""CN=Administrators Hit"" serviceConnectionPoint", True, "InitialiseDirectory")
			Dim resourceDE As DirectoryEntry = Nothing
			' Unlike the Global Settings poll, this loop does not reload the manager and checks
			' only the lookup result. At most 59 one-second sleeps pass before the warning on pass
			' 60.
			For index As Integer = 1 To 60
				Try
					resourceDE = GetResourceDirectoryEntry(Resources.AdministratorHit)
				Catch ex As Exception
					outputLog.AppendLine(String.Format("  Error: {0}", ex.Message))
					Log.AddText(String.Format("Error: {0}", ex.Message), True, "InitialiseDirectory")
				End Try
				If resourceDE Is Nothing Then
					If index = 60 Then
						outputLog.AppendLine("  Warning: Administrators ACL object could not be located after 60 seconds.")
						Log.AddText("Warning: Administrators ACL object could not be located after 60 seconds.", True, "InitialiseDirectory")
					Else
						Log.AddText(String.Format("Sleeping for 1 second ({0})", index), True, "InitialiseDirectory")
						Thread.Sleep(1000)
					End If
				Else
					outputLog.AppendLine("  Found Administrators ACL object.")
					Log.AddText("Found Administrators ACL object.", True, "InitialiseDirectory")
					Exit For
				End If
			Next
			' As with Global Settings, this line follows the loop on both outcomes.
			outputLog.AppendLine("  Administrators ACL object Done.")
			Log.AddText("Administrators ACL object Done.", True, "InitialiseDirectory")
		Catch ex As UnauthorizedAccessException
			outputLog.AppendLine("  Unable to create Administrators ACL Service Connection Point.")
			Log.AddText("Unable to create Administrators ACL Service Connection Point.", True, "InitialiseDirectory")
			outputLog.AppendLine(String.Format("  Error: {0}{1}", ex.Message, ControlChars.CrLf))
			Log.AddText(String.Format("Error: {0}{1}", ex, ControlChars.CrLf), True, "InitialiseDirectory")
			Log.AddText("Return False", True, "InitialiseDirectory")
			Return False
		Catch ex As DirectoryServicesCOMException
			If ex.ErrorCode = -2147019886 Then
				outputLog.AppendLine("  ""CN=Administrators Hit,CN=Authentication Server,CN=Fenrirex"" already exists.")
				Log.AddText("""CN=Administrators Hit,CN=Authentication Server,CN=Fenrirex"" already exists.", True, "InitialiseDirectory")
			Else
				outputLog.AppendLine(String.Format("  Error: ""CN=Administrators Hit"" {0}", ex.Message))
				Log.AddText(String.Format("Error: ""CN=Administrators Hit"" {0}", ex.Message), True, "InitialiseDirectory")
			End If
			Try
				adsSearch = _domainControllerManager.GetDomainSearcher(primaryDomain, "")
				adsSearch.SearchScope = SearchScope.Subtree
				adsSearch.PropertyNamesOnly = True
				' Takes the first connection point in the primary domain that carries this
				' keyword, which need not be the child of the Authentication Server container.
				adsSearch.Filter = (String.Format("(&(objectClass=serviceConnectionPoint)(keywords={0}))", AdministratorHitGuid))
				Log.AddText(String.Format("Search Filter: {0}", adsSearch.Filter), True, "InitialiseDirectory")
				adsSearchResult = adsSearch.FindOne
				Log.AddText(String.Format("Search Result exists: {0}", (Not (adsSearchResult Is Nothing))), True, "InitialiseDirectory")
				adsAdministratorsHitService = adsSearchResult.GetDirectoryEntry
				outputLog.AppendLine("  Administrators ACL Service Connection Point located.")
				Log.AddText("Administrators ACL Service Connection Point located.", True, "InitialiseDirectory")
			Catch exx As Exception
				outputLog.AppendLine(String.Format("  Unable to locate existing Administrators ACL Service Connection Point.{0}  Error: {1}{2}", ControlChars.CrLf, exx.Message, ControlChars.CrLf))
				Log.AddText(String.Format("Unable to locate existing Administrators ACL Service Connection Point.{0}  Error: {1}{2}", ControlChars.CrLf, exx, ControlChars.CrLf), True, "InitialiseDirectory")
				Log.AddText("Return False", True, "InitialiseDirectory")
				Return False
			End Try
		End Try

		Try
			Log.AddText("Creating ""CN=Operators Hit"" serviceConnectionPoint", True, "InitialiseDirectory")
			' Operators Hit mirrors Administrators Hit: the same parent, its own OperatorHitGuid
			' keywords value, the same non-reloading poll on Resources.OperatorHit, and the same
			' keyword-search fallback when it already exists.
			adsOperatorsHitService = adsSystem.Children.Add("CN=Operators Hit", "serviceConnectionPoint")
			adsOperatorsHitService.Properties("keywords").Add(OperatorHitGuid)
			adsOperatorsHitService.CommitChanges()
			Log.AddText("Created ""CN=Operators Hit"" serviceConnectionPoint", True, "InitialiseDirectory")
			Dim resourceDE As DirectoryEntry = Nothing
			For index As Integer = 1 To 60
				Try
					resourceDE = GetResourceDirectoryEntry(Resources.OperatorHit)
				Catch ex As Exception
					outputLog.AppendLine(String.Format("  Error: {0}", ex.Message))
					Log.AddText(String.Format("Error: {0}", ex.Message), True, "InitialiseDirectory")
				End Try
				If resourceDE Is Nothing Then
					If index = 60 Then
						outputLog.AppendLine("  Warning: Operators ACL object could not be located after 60 seconds.")
						Log.AddText("Warning: Operators ACL object could not be located after 60 seconds.", True, "InitialiseDirectory")
					Else
						Log.AddText(String.Format("Sleeping for 1 second ({0})", index), True, "InitialiseDirectory")
						Thread.Sleep(1000)
					End If
				Else
					outputLog.AppendLine("  Found Operators ACL object.")
					Log.AddText("Found Operators ACL object.", True, "InitialiseDirectory")
					Exit For
				End If
			Next
			outputLog.AppendLine("  Operators ACL object Done.")
			Log.AddText("Operators ACL object Done.", True, "InitialiseDirectory")
		Catch ex As UnauthorizedAccessException
			outputLog.AppendLine("  Unable to create Operators ACL Service Connection Point.")
			Log.AddText("Unable to create Operators ACL Service Connection Point.", True, "InitialiseDirectory")
			outputLog.AppendLine(String.Format("  Error: {0}{1}", ex, ControlChars.CrLf))
			Log.AddText(String.Format("Error: {0}{1}", ex.Message, ControlChars.CrLf), True, "InitialiseDirectory")
			Log.AddText("Return False", True, "InitialiseDirectory")
			Return False
		Catch ex As DirectoryServicesCOMException
			If ex.ErrorCode = -2147019886 Then
				outputLog.AppendLine("  ""CN=Operators Hit,CN=Authentication Server,CN=Fenrirex"" already exists.")
				Log.AddText("""CN=Operators Hit,CN=Authentication Server,CN=Fenrirex"" already exists.", True, "InitialiseDirectory")
			Else
				outputLog.AppendLine(String.Format("  Error: ""CN=Operators Hit"" {0}", ex.Message))
				Log.AddText(String.Format("Error: ""CN=Operators Hit"" {0}", ex.Message), True, "InitialiseDirectory")
			End If
			Try
				adsSearch = _domainControllerManager.GetDomainSearcher(primaryDomain, "")
				adsSearch.SearchScope = SearchScope.Subtree
				adsSearch.PropertyNamesOnly = True
				adsSearch.Filter = (String.Format("(&(objectClass=serviceConnectionPoint)(keywords={0}))", OperatorHitGuid))
				Log.AddText(String.Format("Search Filter: {0}", adsSearch.Filter), True, "InitialiseDirectory")
				adsSearchResult = adsSearch.FindOne
				Log.AddText(String.Format("Search Result exists: {0}", (Not (adsSearchResult Is Nothing))), True, "InitialiseDirectory")
				adsOperatorsHitService = adsSearchResult.GetDirectoryEntry
				outputLog.AppendLine("  Operators ACL Service Connection Point located.")
				Log.AddText("Operators ACL Service Connection Point located.", True, "InitialiseDirectory")
			Catch exx As Exception
				outputLog.AppendLine(String.Format("  Unable to locate existing Operators ACL Service Connection Point.{0}  Error: {1}{2}", ControlChars.CrLf, exx.Message, ControlChars.CrLf))
				Log.AddText(String.Format("Unable to locate existing Operators ACL Service Connection Point.{0}  Error: {1}{2}", ControlChars.CrLf, exx, ControlChars.CrLf), True, "InitialiseDirectory")
				Log.AddText("Return False", True, "InitialiseDirectory")
				Return False
			End Try
		End Try

		Try
			' Failures adding this computer to the servers group go only to Log, not to outputLog,
			' and do not stop the run.
			AddComputerToServersGroupAD(globalSettings.GUIDServers, outputLog)
		Catch exx As Exception
			Log.AddText(String.Format("Error: {0}", exx.Message), True, "InitialiseDirectory")
			Log.AddText("Is Authentication Server: False", True, "InitialiseDirectory")
		End Try

		outputLog.AppendLine("- Securing Authentication Server storage...")
		Log.AddText("Securing Authentication Server storage...", True, "InitialiseDirectory")
		' Each rule stays Nothing if its constructor throws, and every later use is guarded. A
		' missing rule is silently left out of the ACL and does not stop the run.
		Dim administratorsAccessRule As ActiveDirectoryAccessRule = Nothing
		Dim operatorsAccessRule As ActiveDirectoryAccessRule = Nothing
		Dim serversAccessRule As ActiveDirectoryAccessRule = Nothing
		Dim AuthenticatedUsers As ActiveDirectoryAccessRule = Nothing
		Dim AuthenticatedUsersReadOnly As ActiveDirectoryAccessRule = Nothing
		Dim DomainAdminsAccessRule As ActiveDirectoryAccessRule = Nothing
		Dim EnterpriseAdminsAccessRule As ActiveDirectoryAccessRule = Nothing

		Try
			' The three product group rules, like Enterprise Admins, use
			' ActiveDirectorySecurityInheritance.All so they reach child objects. The Domain
			' Admins and Authenticated Users rules use the constructor without an inheritance
			' argument and apply to the object itself.
			administratorsAccessRule = New ActiveDirectoryAccessRule(sidFenrirexAdministrators, ActiveDirectoryRights.GenericAll, AccessControlType.Allow, ActiveDirectorySecurityInheritance.All)
		Catch ex As Exception
			outputLog.AppendLine(String.Format("  Unable to create {0} ACL.{1}  Error: {2}{3}{4}", DirectoryGroups.Administrators, ControlChars.CrLf, ex.Message, ControlChars.CrLf, ControlChars.CrLf))
			Log.AddText(String.Format("Unable to create {0} ACL.{1}  Error: {2}{3}", DirectoryGroups.Administrators, ControlChars.CrLf, ex, ControlChars.CrLf), True, "InitialiseDirectory")
		End Try
		Try
			operatorsAccessRule = New ActiveDirectoryAccessRule(sidFenrirexOperators, ActiveDirectoryRights.GenericAll, AccessControlType.Allow, ActiveDirectorySecurityInheritance.All)
		Catch ex As Exception
			outputLog.AppendLine(String.Format("  Unable to create {0} ACL.{1}  Error: {2}{3}{4}", DirectoryGroups.Operators, ControlChars.CrLf, ex.Message, ControlChars.CrLf, ControlChars.CrLf))
			Log.AddText(String.Format("Unable to create {0} ACL.{1}  Error: {2}{3}", DirectoryGroups.Operators, ControlChars.CrLf, ex, ControlChars.CrLf), True, "InitialiseDirectory")
		End Try
		Try
			serversAccessRule = New ActiveDirectoryAccessRule(sidAuthenticationServers, ActiveDirectoryRights.GenericAll, AccessControlType.Allow, ActiveDirectorySecurityInheritance.All)
		Catch ex As Exception
			outputLog.AppendLine(String.Format("  Unable to create {0} ACL.{1}  Error: {2}{3}{4}", DirectoryGroups.Servers, ControlChars.CrLf, ex.Message, ControlChars.CrLf, ControlChars.CrLf))
			Log.AddText(String.Format("Unable to create {0} ACL.{1}  Error: {2}{3}", DirectoryGroups.Servers, ControlChars.CrLf, ex, ControlChars.CrLf), True, "InitialiseDirectory")
		End Try
		' S-1-5-11 is the well-known Authenticated Users SID, parsed here from its string form. It
		' needs no directory lookup, so unlike the two SIDs below it is never Nothing.
		Dim WellKnownSidAuthenticatedUsers As SecurityIdentifier = New SecurityIdentifier("S-1-5-11")
		' Either SID can come back Nothing. The matching rule is then skipped with a message
		' instead of failing the run.
		Dim WellKnownSidDomainAdmins As SecurityIdentifier = GetWellKnownSid(WellKnownSidType.AccountDomainAdminsSid, _domainControllerManager.PrimaryDomainName)
		' Domain Admins is resolved with the manager's PrimaryDomainName, not the primaryDomain
		' argument. Enterprise Admins is resolved with an empty domain name.
		Dim WellKnownSidEnterpriseAdmins As SecurityIdentifier = GetWellKnownSid(WellKnownSidType.AccountEnterpriseAdminsSid, "")
		Try
			AuthenticatedUsers = New ActiveDirectoryAccessRule(WellKnownSidAuthenticatedUsers, ActiveDirectoryRights.GenericAll, AccessControlType.Allow)
		Catch ex As Exception
			outputLog.AppendLine(String.Format("  Unable to create Authenticated Users ACL.{0}  Error: {1}{2}", ControlChars.CrLf, ex.Message, ControlChars.CrLf))
			Log.AddText(String.Format("Unable to create Authenticated Users ACL.{0}  Error: {1}{2}", ControlChars.CrLf, ex, ControlChars.CrLf), True, "InitialiseDirectory")
		End Try
		Try
			AuthenticatedUsersReadOnly = New ActiveDirectoryAccessRule(WellKnownSidAuthenticatedUsers, ActiveDirectoryRights.GenericRead, AccessControlType.Allow)
		Catch ex As Exception
			outputLog.AppendLine(String.Format("  Unable to create Authenticated Users readonly ACL.{0}  Error: {1}{2}", ControlChars.CrLf, ex.Message, ControlChars.CrLf))
			Log.AddText(String.Format("Unable to create Authenticated Users readonly ACL.{0}  Error: {1}{2}", ControlChars.CrLf, ex, ControlChars.CrLf), True, "InitialiseDirectory")
		End Try
		Try
			If WellKnownSidDomainAdmins Is Nothing Then
				outputLog.AppendLine(String.Format("  Unable to create Domain Admins ACL as no SID was found.{0}", ControlChars.CrLf))
				Log.AddText(String.Format("Unable to create Domain Admins ACL as no SID was found.{0}{1}", ControlChars.CrLf, ControlChars.CrLf), True, "InitialiseDirectory")
			Else
				' This Domain Admins full-control rule is never added to any object. It is used
				' only for the removal on the Operators Hit object.
				DomainAdminsAccessRule = New ActiveDirectoryAccessRule(WellKnownSidDomainAdmins, ActiveDirectoryRights.GenericAll, AccessControlType.Allow)
			End If
		Catch ex As Exception
			outputLog.AppendLine(String.Format("  Unable to create Domain Admins ACL.{0}  Error: {1}{2}", ControlChars.CrLf, ex.Message, ControlChars.CrLf))
			Log.AddText(String.Format("Unable to create Domain Admins ACL.{0}  Error: {1}{2}{3}", ControlChars.CrLf, ex, ControlChars.CrLf, ControlChars.CrLf), True, "InitialiseDirectory")
		End Try
		Try
			If WellKnownSidEnterpriseAdmins Is Nothing Then
				outputLog.AppendLine(String.Format("  Unable to create Enterprise Admins ACL as no SID was found.{0}", ControlChars.CrLf))
				Log.AddText(String.Format("Unable to create Enterprise Admins ACL as no SID was found.{0}{1}", ControlChars.CrLf, ControlChars.CrLf), True, "InitialiseDirectory")
			Else
				EnterpriseAdminsAccessRule = New ActiveDirectoryAccessRule(WellKnownSidEnterpriseAdmins, ActiveDirectoryRights.GenericAll, AccessControlType.Allow, ActiveDirectorySecurityInheritance.All)
			End If
		Catch ex As Exception
			outputLog.AppendLine(String.Format("  Unable to create Enterprise Admins ACL.{0}  Error: {1}{2}", ControlChars.CrLf, ex.Message, ControlChars.CrLf))
			Log.AddText(String.Format("Unable to create Enterprise Admins ACL.{0}  Error: {1}{2}{3}", ControlChars.CrLf, ex, ControlChars.CrLf, ControlChars.CrLf), True, "InitialiseDirectory")
		End Try
		' Resulting explicit grants. Realms container: Enterprise Admins, administrators and
		' servers. Global Settings: administrators, servers and Authenticated Users read.
		' Administrators Hit: administrators and Authenticated Users read. Operators Hit:
		' operators and Authenticated Users read, with any matching Domain Admins full-control
		' rule removed.
		Dim ad As ActiveDirectorySecurity
		Try
			' ObjectSecurity returns the entry's security descriptor as an ActiveDirectorySecurity
			' object. Rule changes made through ad stay in memory until CommitChanges on the same
			' entry writes them.
			ad = adsFenrirexServersContainer.ObjectSecurity         'Get it
			' The first argument blocks inheritance from the parent. The second, False, discards
			' the inherited rules instead of copying them as explicit ones, so after commit the
			' object keeps only its explicit rules plus those added below.
			ad.SetAccessRuleProtection(True, False)                        'Set that inheritance is not allowed
			If Not AuthenticatedUsers Is Nothing Then
				' The Authenticated Users GenericAll rule is only ever used for removal, never
				' added. It strips a matching explicit full-control rule before read-only access
				' is granted where needed.
				ad.RemoveAccessRule(AuthenticatedUsers)
			End If
			If Not EnterpriseAdminsAccessRule Is Nothing Then
				' Enterprise Admins is granted only on the realms container. None of the three
				' connection points is given this rule.
				ad.AddAccessRule(EnterpriseAdminsAccessRule)
			End If
			If Not administratorsAccessRule Is Nothing Then
				ad.AddAccessRule(administratorsAccessRule)
			End If
			If Not serversAccessRule Is Nothing Then
				ad.AddAccessRule(serversAccessRule)
			End If
			' Each object's security is committed in its own Try, so a failure on one object does
			' not keep the rest from being secured. None of these failures return False.
			adsFenrirexServersContainer.CommitChanges()
			outputLog.AppendLine(String.Format("  {0} Container ACL Done.", RealmsContainerName))
			Log.AddText(String.Format("{0} Container ACL Done.", RealmsContainerName), True, "InitialiseDirectory")
		Catch ex As UnauthorizedAccessException
			' The two named exception types change only the wording of the message. Their handling
			' matches the general Catch, and the next object is still secured.
			outputLog.AppendLine(String.Format("  {0} Container Unauthorized Access Exception Error: {1}", RealmsContainerName, ex.Message))
			Log.AddText(String.Format("{0} Container UnauthorizedAccessException Error: {1}", RealmsContainerName, ex), True, "InitialiseDirectory")
		Catch ex As IdentityNotMappedException
			outputLog.AppendLine(String.Format("  {0} Container Identity Not Mapped Exception Error: {1}", RealmsContainerName, ex.Message))
			Log.AddText(String.Format("{0} Container IdentityNotMappedException Error: {1}", RealmsContainerName, ex), True, "InitialiseDirectory")
		Catch ex As Exception
			outputLog.AppendLine(String.Format("  {0} Container Error: {1}", RealmsContainerName, ex.Message))
			Log.AddText(String.Format("{0} Container Error: {1}", RealmsContainerName, ex), True, "InitialiseDirectory")
		End Try

		Try
			ad = adsAuthenticationServerService.ObjectSecurity         'Get it
			ad.SetAccessRuleProtection(True, False)                                         'Set that inheritance is not allowed
			' The Authenticated Users full-control rule is removed before the read-only rule for
			' the same SID is added. Done the other way round, the GenericAll removal could also
			' strip the read rights just granted.
			If Not AuthenticatedUsers Is Nothing Then
				ad.RemoveAccessRule(AuthenticatedUsers)
			End If
			If Not administratorsAccessRule Is Nothing Then
				ad.AddAccessRule(administratorsAccessRule)
			End If
			If Not AuthenticatedUsersReadOnly Is Nothing Then
				ad.AddAccessRule(AuthenticatedUsersReadOnly)
			End If
			If Not serversAccessRule Is Nothing Then
				ad.AddAccessRule(serversAccessRule)
			End If
			adsAuthenticationServerService.CommitChanges()
			outputLog.AppendLine("  Global Settings Done.")
			Log.AddText("Global Settings Done.", True, "InitialiseDirectory")
		Catch ex As UnauthorizedAccessException
			outputLog.AppendLine(String.Format("  Global Settings Unauthorized Access Exception Error: {0}", ex.Message))
			Log.AddText(String.Format("Global Settings UnauthorizedAccessException Error: {0}", ex), True, "InitialiseDirectory")
		Catch ex As IdentityNotMappedException
			outputLog.AppendLine(String.Format("  Global Settings Identity Not Mapped Exception Error: {0}", ex.Message))
			Log.AddText(String.Format("Global Settings IdentityNotMappedException Error: {0}", ex), True, "InitialiseDirectory")
		Catch ex As Exception
			outputLog.AppendLine(String.Format("  Global Settings Error: {0}", ex.Message))
			Log.AddText(String.Format("Global Settings Error: {0}", ex), True, "InitialiseDirectory")
		End Try

		Try
			ad = adsAdministratorsHitService.ObjectSecurity         'Get it
			ad.SetAccessRuleProtection(True, False)                                         'Set that inheritance is not allowed
			If Not AuthenticatedUsers Is Nothing Then
				ad.RemoveAccessRule(AuthenticatedUsers)
			End If
			If Not AuthenticatedUsersReadOnly Is Nothing Then
				ad.AddAccessRule(AuthenticatedUsersReadOnly)
			End If
			If Not administratorsAccessRule Is Nothing Then
				ad.AddAccessRule(administratorsAccessRule)
			End If
			adsAdministratorsHitService.CommitChanges()
			outputLog.AppendLine("  Administrators ACL Done.")
			Log.AddText("Administrators ACL Done.", True, "InitialiseDirectory")
		Catch ex As UnauthorizedAccessException
			outputLog.AppendLine(String.Format("  Administrators Unauthorized Access Exception Error: {0}", ex.Message))
			Log.AddText(String.Format("Administrators UnauthorizedAccessException Error: {0}", ex), True, "InitialiseDirectory")
		Catch ex As IdentityNotMappedException
			outputLog.AppendLine(String.Format("  Administrators Identity Not Mapped Exception Error: {0}", ex.Message))
			Log.AddText(String.Format("Administrators IdentityNotMappedException Error: {0}", ex), True, "InitialiseDirectory")
		Catch ex As Exception
			outputLog.AppendLine(String.Format("  Administrators Error: {0}", ex.Message))
			Log.AddText(String.Format("Administrators Error: {0}", ex), True, "InitialiseDirectory")
		End Try

		Try
			ad = adsOperatorsHitService.ObjectSecurity         'Get it
			ad.SetAccessRuleProtection(True, False)                                         'Set that inheritance is not allowed
			If Not AuthenticatedUsers Is Nothing Then
				ad.RemoveAccessRule(AuthenticatedUsers)
			End If
			If Not DomainAdminsAccessRule Is Nothing Then
				ad.RemoveAccessRule(DomainAdminsAccessRule)
			End If
			If Not AuthenticatedUsersReadOnly Is Nothing Then
				ad.AddAccessRule(AuthenticatedUsersReadOnly)
			End If
			If Not operatorsAccessRule Is Nothing Then
				ad.AddAccessRule(operatorsAccessRule)
			End If
			adsOperatorsHitService.CommitChanges()
			outputLog.AppendLine("  Operators ACL Done.")
			Log.AddText("Operators ACL Done.", True, "InitialiseDirectory")
		Catch ex As UnauthorizedAccessException
			outputLog.AppendLine(String.Format("  Operators Unauthorized Access Exception Error: {0}", ex.Message))
			Log.AddText(String.Format("Operators UnauthorizedAccessException Error: {0}", ex), True, "InitialiseDirectory")
		Catch ex As IdentityNotMappedException
			outputLog.AppendLine(String.Format("  Operators Identity Not Mapped Exception Error: {0}", ex.Message))
			Log.AddText(String.Format("Operators IdentityNotMappedException Error: {0}", ex), True, "InitialiseDirectory")
		Catch ex As Exception
			outputLog.AppendLine(String.Format("  Operators Error: {0}", ex.Message))
			Log.AddText(String.Format("Operators Error: {0}", ex), True, "InitialiseDirectory")
		End Try

		' A zero quadrant minimum is treated as unset and replaced with 2 before the save. Any
		' other value is kept.
		If globalSettings.PinGridMIPMinNumberOfQuadrants = 0 Then
			globalSettings.PinGridMIPMinNumberOfQuadrants = 2
		End If

		' The settings are saved once, after all directory work. The three group GUIDs, schema
		' version 10 and the quadrant default set above are all written by this single call.
		outputLog.Append("- Saving Initialise settings...")
		Log.AddText("Saving Initialise settings...", True, "InitialiseDirectory")
		Try
			' A failed save is only logged, and the method still returns True below, so the new
			' group GUIDs can be lost while the caller sees success.
			globalSettings.Save()
			outputLog.AppendLine("  Done.")
			Log.AddText("Global Settings save complete.", True, "InitialiseDirectory")
		Catch ex As Exception
			' On a failed save, outputLog gets "Error:" and the message on separate lines. That
			' text is also part of the event log entry written next.
			outputLog.AppendLine("  Error: ")
			outputLog.AppendLine(String.Format("  {0}", ex.Message))
			Log.AddText(String.Format("Error Detail: {0}", ex), True, "InitialiseDirectory")
		End Try

		' Only runs when no earlier step returned False. Runs that stop early never write this
		' event, and their output exists only in outputLog and Log.
		EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("Fenrirex Directory setup log: {0}{1}", ControlChars.CrLf, outputLog), EventLogEntryType.Information, 1806)

		If Not (adsSearch Is Nothing) Then
			adsSearch.Dispose()
		End If
		If Not (adsUsers Is Nothing) Then
			adsUsers.Dispose()
		End If
		If Not (adsFenrirexAdministratorsGroup Is Nothing) Then
			adsFenrirexAdministratorsGroup.Dispose()
		End If
		If Not (adsFenrirexOperatorsGroup Is Nothing) Then
			adsFenrirexOperatorsGroup.Dispose()
		End If
		If Not (adsAuthenticationServersGroup Is Nothing) Then
			adsAuthenticationServersGroup.Dispose()
		End If
		If Not (adsSystem Is Nothing) Then
			adsSystem.Dispose()
		End If
		If Not (adsContainer Is Nothing) Then
			adsContainer.Dispose()
		End If
		If Not (adsFenrirexServersContainer Is Nothing) Then
			adsFenrirexServersContainer.Dispose()
		End If
		If Not (adsAuthenticationServerService Is Nothing) Then
			adsAuthenticationServerService.Dispose()
		End If
		If Not (adsAdministratorsHitService Is Nothing) Then
			adsAdministratorsHitService.Dispose()
		End If
		If Not (adsOperatorsHitService Is Nothing) Then
			adsOperatorsHitService.Dispose()
		End If

		Log.AddText("Return True", True, "InitialiseDirectory")
		Return True
	End Function

#End Region

#End Region

#End Region


End Class
