' Implements the directory-side account and role operations for an Active Directory connection. It
' decrypts the protected global settings stored on a directory attribute, checks whether domains
' exist, changes and resets passwords, unlocks accounts, counts enabled, PSM and MFA users, and
' tests or changes role group membership. Most methods share the forest's domain list and
' searchers from _domainControllerManager, and role groups are reached through
' GetRoleDirectoryEntry and GetRoleDirectorySearcher. Failures are generally logged, written to
' the event log with an event id, and rethrown as ApplicationException or
' ActiveDirectoryOperationException. DomainsExists and CurrentContextHasRoleRights instead report
' failure by returning False.
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.IO
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports Fenrirex.Common
Imports Fenrirex.Common.Enums
Imports Fenrirex.Core.CryptoGraphy
Imports Fenrirex.Enums
Partial Public Class ActiveDirectoryConnection
    Inherits AbstractConnection

#Region "Methods"

#Region "LoadGlobalSettingsProtected"

    'Populates properties that require elevated access  to decrypt the protected connection settings 
    Public Overrides Sub LoadGlobalSettingsProtected(ByVal globalSettings As GlobalSettings)

        ' The symmetric key must be loaded before anything is read, because the protected blob can
        ' only be decrypted with the keys list built from it.
        Log.AddHeader1("LoadGlobalSettingsProtected")
        Log.AddText("Received Values globalSettings exists: " & (globalSettings IsNot Nothing).ToString(), True, "LoadGlobalSettingsProtected")
        Log.AddText("Calling LoadSymmetricKey()", True, "LoadGlobalSettingsProtected")
        LoadSymmetricKey(globalSettings)

        ' The list is cleared and rebuilt on every call, so a key from an earlier load cannot be
        ' used for this decryption. An empty or missing key leaves the list empty.
        _keys.Clear()
        If (Not String.IsNullOrEmpty(_symmetricKey)) Then _keys.Add(_symmetricKey)
    
        ' With an empty key list the method stops here, before the directory attribute is read.
        ' None of the protected values are copied into globalSettings in that case.
        If (_keys Is Nothing OrElse _keys.Count = 0) Then
            Log.AddText("LoadGlobalSettingsProtected could not continue. Symmetric encryption key was not loaded.", True, "LoadGlobalSettingsProtected")
            ' No key without a certificate: the settings load as GlobalSettings.Reset expects (basic only).
            Throw New System.Security.Cryptography.CryptographicException("LoadGlobalSettingsProtected could not continue. Symmetric encryption key was not loaded.")
        End If

        Log.AddText("Getting ProtectedGlobal Settings data", True, "LoadGlobalSettingsProtected")
        ' The protected settings share one LDAP attribute on the global settings entry with other
        ' data. GetDataInAttributeTag selects the part tagged as GlobalSettingsProtected.
        Dim data As String = GetDataInAttributeTag(_globalsettingsDirectoryEntry.Properties(LdapAttributeName), LDAPdataType.GlobalSettingsProtected)
        Log.AddTextLength("XMLFenrirexGlobalSettingsProtected: {0} characters", data, True)
        ' An empty section is not an error. The passed-in globalSettings keeps whatever protected
        ' values it already held, and only the save check below still runs.
        If (data.Length > 0) Then
            Try
                Log.AddText("Create New XMLblob from existing data", True, "LoadGlobalSettingsProtected")
                ' The blob is built from the stored text and the key list. Modified reports that
                ' the blob changed while it was being read, so it is written back below.
                Dim xmlBlobGlobalSettingsProtected As New XmlBlobGlobalSettingsProtected(data, _keys)
                ' The flag is only ever raised here, never cleared. A True value set on this field
                ' before the call therefore still triggers the save.
                If (xmlBlobGlobalSettingsProtected.Modified) Then Me._mustSaveGlobalSettings = True
                globalSettings.SMTPUsername = xmlBlobGlobalSettingsProtected.SMTPUsername
                Log.AddText(String.Format("SMTPUsername set to: {0}", globalSettings.SMTPUsername), True, "LoadGlobalSettingsProtected")
                globalSettings.SMTPPassword = xmlBlobGlobalSettingsProtected.SMTPPassword
                Log.AddTextLength("SMTPPassword set to: {0} characters", globalSettings.SMTPPassword, True)
                globalSettings.SMSProviders = xmlBlobGlobalSettingsProtected.SMSProviders
                Log.AddText("SMSProviders set to: {0} entries", globalSettings.SMSProviders, True, "LoadGlobalSettingsProtected")

                globalSettings.MfaActivationCode = xmlBlobGlobalSettingsProtected.MfaActivationCode
                Log.AddText(String.Format("MfaActivationCode set to: {0}", globalSettings.MfaActivationCode), True, "LoadGlobalSettingsProtected")

                globalSettings.PsmActivationCode = xmlBlobGlobalSettingsProtected.PsmActivationCode
                Log.AddText(String.Format("PsmActivationCode set to: {0}", globalSettings.PsmActivationCode), True, "LoadGlobalSettingsProtected")
                globalSettings.CmsSettings = xmlBlobGlobalSettingsProtected.CmsSettings
                Log.AddText(String.Format("CmsSettings set to: {0}", globalSettings.CmsSettings), True, "LoadGlobalSettingsProtected")

                globalSettings.Applications = xmlBlobGlobalSettingsProtected.Applications
                Log.AddText("Loaded applications from xml blob.", True, "LoadGlobalSettingsProtected")

                globalSettings.ExternalSettingsValues = xmlBlobGlobalSettingsProtected.ExternalSettingsValues
                Log.AddText("Loaded external settings values from xml blob.", True, "LoadGlobalSettingsProtected")

            Catch ex As Security.Cryptography.CryptographicException
                ' Cryptographic failures are logged and rethrown with their original type, so
                ' callers can tell a key problem apart from other load errors.
                EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("A Cryptographic Exception occurred loading Protected Global Settings information.{0}{1}",
                                                                          vbCrLf, ex), EventLogEntryType.Error, 3816)
                Log.AddText(String.Format("Error: {0}", ex), True, "LoadGlobalSettingsProtected")
                Log.AddText("Throwing CryptographicException", True, "LoadGlobalSettingsProtected")
                Throw ex
            Catch ex As Exception
                ' Any other failure, for example while parsing or reading a property, is wrapped
                ' in an ApplicationException that keeps the original as its inner exception.
                EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("An error occurred loading Protected Global Settings information.{0}{1}",
                                                                          vbCrLf, ex), EventLogEntryType.Error, 3816)
                Log.AddText(String.Format("Error: {0}", ex), True, "LoadGlobalSettingsProtected")
                Log.AddText("Throwing ApplicationException", True, "LoadGlobalSettingsProtected")

                Throw New ApplicationException("Unable to load Global Settings Protected information.", ex)
            End Try

        End If
        Log.AddText(String.Format("MustSaveGlobalSettings: {0}", _mustSaveGlobalSettings), True, "LoadGlobalSettingsProtected")
        ' The save happens after every protected value has been copied into globalSettings, so the
        ' written data includes them.
        If (_mustSaveGlobalSettings) Then
            Log.AddText("Calling SaveGlobalSettings()", True, "LoadGlobalSettingsProtected")
            SaveGlobalSettings(globalSettings)
        End If
    End Sub

#End Region

#Region "DomainsExists"

    ' Returns wether a domain exists in the forest
    ' this method should not throw any exceptions
    Public Overrides Function DomainsExists(ByVal domain As String) As Boolean
        Log.AddHeader1("DomainsExists")
        Log.AddText("Received Values                domain: " & domain, True, "DomainsExists")

        ' A null or empty name returns False without querying the forest, which keeps the rule
        ' that this method never throws.
        If String.IsNullOrEmpty(domain) Then
            Log.AddText("Returning False", True, "DomainsExists")
            Return False
        End If

        Try
            Log.AddText("Getting Domains in Forest", True, "DomainsExists")
            ' The domain DNS names come from the domain controller manager. Any failure while
            ' reading or walking them is caught below and turned into False.
            Dim domains As List(Of String) = _domainControllerManager.DomainDnsNames
            
            Log.AddText("Domains loaded", True, "DomainsExists")
            Log.AddText(String.Format("Number of Domains found: {0}", domains.Count), True, "DomainsExists")
            For Each dom As String In domains
                Log.AddText(String.Format("Checking domain: {0}", dom), True, "DomainsExists")
                ' The comparison is case-insensitive because both sides are upper-cased. For
                ' example, "Corp.Local" matches "CORP.local". The first match ends the scan.
                If (UCase(dom) = UCase(domain)) Then
                    Log.AddText("Domain found. Retuning True", True, "DomainsExists")
                    Return True
                End If
            Next
        Catch ex As Exception
            Log.AddText(String.Format("Error: {0}", ex), True, "DomainsExists")
            Log.AddText("Error finding Domain. Returning False", True, "DomainsExists")
            Return False
        End Try
        Log.AddText("Domain not found. Returning False", True, "DomainsExists")
        Return False
    End Function

#End Region

#Region "ChangeAdPassword"

    ''' <summary>
    ''' Changes a user's password through the ADSI ChangePassword call, which needs the current
    ''' password. Nothing happens when the user has no directory account.
    ''' </summary>
    Public Overrides Sub ChangeAdPassword(ByVal user As User,
                                          ByVal oldPassword As String,
                                          ByVal newPassword As String)

        Log.AddHeader1("ChangeAdPassword")
        Log.AddText("Received Values    user object exists: " & (user IsNot Nothing).ToString(), True, "ChangeAdPassword")
        Log.AddTextLength("                          oldPassword: {0} chars", oldPassword, True)
        Log.AddTextLength("                          newPassword: {0} chars", newPassword, True)
        Log.AddText("User ExistsAD: " & user.ExistsAD.ToString(), True, "ChangeAdPassword")
        If user.ExistsAD Then
            Try
                Log.AddText("Invoking ChangePassword", True, "ChangeAdPassword")
                ' ChangePassword takes the old and new passwords in that order. The directory
                ' applies its own password policy and rejects the call if the old password is
                ' wrong.
                user.DirectoryEntry.Invoke("ChangePassword", New Object() {oldPassword, newPassword})
                Log.AddText("ChangePassword complete", True, "ChangeAdPassword")

                EventLog.WriteEntry(EventLogs.FenrirexAD,
                                    "The Active Directory password for the user account " & user.ToString() &
                                    " has been successfully changed.",
                                    EventLogEntryType.Information, 1810, user.AccountSid)

            Catch ex As Exception
                Log.AddText(String.Format("Error: {0}", ex), True, "ChangeAdPassword")
                ' When the failure is wrapped, the inner exception carries the directory's own
                ' message, so that message is logged in preference to the wrapper's.
                If (ex.InnerException IsNot Nothing) Then
                    EventLog.WriteEntry(EventLogs.FenrirexAD,
                                        "Unable to change the Active Directory password for user account " &
                                        user.ToString() & "." & vbCrLf & ex.InnerException.Message,
                                        EventLogEntryType.Warning, 2843, user.AccountSid)
                Else
                    EventLog.WriteEntry(EventLogs.FenrirexAD,
                                        "Unable to change the Active Directory password for user account " &
                                        user.ToString() & "." & vbCrLf & ex.Message, EventLogEntryType.Warning,
                                        2843, user.AccountSid)
                End If
                Log.AddText("Throwing ApplicationException", True, "ChangeAdPassword")

                ' Only the text before the first "(" is kept. For example, "Access is denied.
                ' (details)" becomes "Access is denied. ", and the caller sees the message without
                ' the bracketed technical suffix.
                Throw New ApplicationException(If(ex.InnerException IsNot Nothing, ex.InnerException, ex).Message.Split("("c)(0))
            End Try
        End If

    End Sub

#End Region

#Region "ResetAdPassword"

    ''' <summary>
    ''' Sets a new password without knowing the old one, through the ADSI SetPassword call. The
    ''' user's "cannot change password" setting is honoured unless the caller overrides it.
    ''' </summary>
    Public Overrides Sub ResetAdPassword(ByVal user As User,
                                         ByVal newPassword As String,
                                         ByVal overrideUserCannotChangePassword As Boolean)

        Log.AddHeader1("ResetAdPassword")
        Log.AddText("Received Values    user object exists: " & (user IsNot Nothing).ToString(), True, "ResetAdPassword")
        Log.AddTextLength("                          newPassword: {0} chars", newPassword, True)
        Log.AddText("     OverrideUserCannotChangePassword: " & overrideUserCannotChangePassword.ToString(), True, "ResetAdPassword")
        Log.AddText(String.Format("User ExistsAD: {0}", user.ExistsAD), True, "ResetAdPassword")
        If user.ExistsAD Then
            ' The block is refused only when both conditions hold: no override was given and the
            ' account is marked as unable to change its password. An override of True skips this
            ' check entirely.
            If Not overrideUserCannotChangePassword AndAlso
               user.UserCannotChangePasswordAD Then
                EventLog.WriteEntry(EventLogs.FenrirexAD,
                                    "Unable to reset the Active Directory password for user account " & user.ToString() &
                                    "." & vbCrLf & "The user is not allowed to change their password.",
                                    EventLogEntryType.Warning, 2815, user.AccountSid)
                Log.AddText("Throwing ApplicationException: Password changes have been disabled for this user account.", True, "ResetAdPassword")
                Throw New ApplicationException("Password changes have been disabled for this user account.")
            End If

            Try
                Log.AddText("Invoking SetPassword", True, "ResetAdPassword")
                ' SetPassword needs only the new password and the rights of the bound context.
                ' Unlike ChangePassword, it does not check an old password.
                user.DirectoryEntry.Invoke("SetPassword", New Object() {newPassword})
                Log.AddText("SetPassword complete", True, "ResetAdPassword")

                EventLog.WriteEntry(EventLogs.FenrirexAD,
                                    "The Active Directory password for the user account " & user.ToString() &
                                    " has been successfully reset.",
                                    EventLogEntryType.Information, 1803, user.AccountSid, New EventData())

            Catch ex As Exception
                Log.AddText(String.Format("Error: {0}", ex), True, "ResetAdPassword")
                If (ex.InnerException IsNot Nothing) Then
                    EventLog.WriteEntry(EventLogs.FenrirexAD,
                                        "Unable to reset the Active Directory password for user account " &
                                        user.ToString() & "." & vbCrLf & ex.InnerException.Message,
                                        EventLogEntryType.Warning, 2815, user.AccountSid, New EventData())
                Else
                    EventLog.WriteEntry(EventLogs.FenrirexAD,
                                        "Unable to reset the Active Directory password for user account " &
                                        user.ToString() & "." & vbCrLf & ex.Message, EventLogEntryType.Warning,
                                        2815, user.AccountSid, New EventData())
                End If
                Log.AddText("Throwing ApplicationException", True, "ResetAdPassword")
                ' The message is shortened the same way as in ChangeAdPassword, cut at the first
                ' "(" of the inner message when there is one.
                Throw New ApplicationException(If(ex.InnerException IsNot Nothing, ex.InnerException, ex).Message.Split("("c)(0))
            End Try

        End If

    End Sub

#End Region

#Region "UnlockUserAccountInAD"

    ''' <summary>
    ''' Clears the account lockout on the user's directory entry. A user without a directory account
    ''' is skipped silently.
    ''' </summary>
    Public Overrides Sub UnlockAdUserAccount(ByVal user As User)

        Log.AddHeader1("UnlockAdUserAccount")
        Log.AddText("Received Values    user object exists: " & (user IsNot Nothing).ToString(), True, "UnlockAdUserAccount")
        Log.AddText("User Exists: " & user.Exists.ToString(), True, "UnlockAdUserAccount")

        If user.ExistsAD Then

            Try
                Log.AddText("Get User Directory Entry", True, "UnlockAdUserAccount")
                ' Setting lockoutTime to 0 is the directory's way of unlocking an account. The
                ' change only sits in the entry's property cache until CommitChanges runs.
                user.DirectoryEntry.Properties("LockOutTime").Value = 0
                Log.AddText("LockOutTime set to: 0", True, "UnlockAdUserAccount")

                ' The commit is what writes the change to the server. Failures from it are caught
                ' below.
                user.DirectoryEntry.CommitChanges()
                Log.AddText("Changes Committed", True, "UnlockAdUserAccount")
                EventLog.WriteEntry(EventLogs.FenrirexAD,
                                    "The user account " & user.ToString() & " has been successfully unlocked.",
                                    EventLogEntryType.Information, 1804, user.AccountSid, New EventData())
            Catch ex As Exception
                Log.AddText(String.Format("Error: {0}", ex), True, "UnlockAdUserAccount")
                EventLog.WriteEntry(EventLogs.FenrirexAD,
                                    "Unable to unlock user account " & user.ToString() & "." & vbCrLf & ex.Message,
                                    EventLogEntryType.Warning, 2816, user.AccountSid, New EventData())
                Log.AddText("Throwing ApplicationException", True, "UnlockAdUserAccount")

                ' The original exception is not attached here; only its message is passed on.
                Throw New ApplicationException(ex.Message)
            End Try
        End If

    End Sub

#End Region

#Region "GetNumber(Online or Offline)AdUsersInForest"

    ''' <summary>
    ''' Counts the enabled users in the forest, with at most one retry. The retry happens only after
    ''' a COMException on the first attempt.
    ''' </summary>
    Public Overrides Function GetNumberOfEnabledAdUsersInForest() As Integer

        Log.AddHeader1("GetNumberOfEnabledAdUsersInForest")
        Dim count As Integer
        Dim shouldRetry As Boolean

        Try
            Log.AddText("Calling GetNumberOfEnabledAdUsersInForectUnhandled", True, "GetNumberOfEnabledAdUsersInForest")
            ' A COMException only marks the call for a retry. Any other exception type fails at
            ' once, wrapped in an ActiveDirectoryOperationException.
            count = GetNumberOfEnabledAdUsersInForestUnhandled()
        Catch cex As COMException
            Log.AddText(String.Format("Error: {0}", cex), True, "GetNumberOfEnabledAdUsersInForest")
            shouldRetry = True
        Catch ex As Exception
            Log.AddText(String.Format("Error: {0}", ex), True, "GetNumberOfEnabledAdUsersInForest")
            Throw New ActiveDirectoryOperationException(String.Format("Unable to retrieve number of Enabled users in directory: {0}", ex.Message), ex)
        End Try
        Log.AddText(String.Format("retry: {0}", shouldRetry), True, "GetNumberOfEnabledAdUsersInForest")
        If shouldRetry Then

            Log.AddText("Calling ResetCurrentServerNames", True, "GetNumberOfEnabledAdUsersInForest")
            ' Resetting the manager before the second attempt makes it rebuild its server state
            ' instead of reusing the state that just failed.
            _domainControllerManager.Reset()
            Log.AddText("Current server names have been reset", True, "GetNumberOfEnabledAdUsersInForest")
            Try
                Log.AddText("Calling GetNumberOfEnabledAdUsersInForectUnhandled attempt #2", True, "GetNumberOfEnabledAdUsersInForest")
                count = GetNumberOfEnabledAdUsersInForestUnhandled()
            Catch ex As Exception
                Log.AddText(String.Format("Error: {0}", ex), True, "GetNumberOfEnabledAdUsersInForest")
                ' On the second attempt every exception type is final, including a COMException,
                ' so the count is tried at most twice.
                Throw New ActiveDirectoryOperationException(String.Format("Unable to retrieve number of Enabled users in directory after two attempts: {0}", ex.Message), ex)
            End Try

        End If
        Log.AddText(String.Format("Returning: {0}", count), True, "GetNumberOfEnabledAdUsersInForest")
        Return count
    End Function

#End Region

#Region "GetEnabledAdUserDistinguishedNamesInDomain"

    ''' <summary>
    ''' Gets the distinguished names of the enabled Active Directory Users in the specified domain.
    ''' </summary>
    ''' <param name="domain">The domain name to get the enabled users from.</param>
    ''' <returns>The distinguished names of the enabled Active Directory users in the domain.</returns>
    ''' <exception cref="ActiveDirectoryOperationException">An Active Directory <see cref="DirectoryServices"/> operation could not be completed.</exception>
    ''' <exception cref="ArgumentNullException">The domain parameter is invalid.</exception>
    Public Overrides Function GetEnabledAdUserDistinguishedNamesInDomain(ByVal domain As String) As List(Of String)
        Log.AddHeader1("GetEnabledAdUserDistinguishedNamesInDomain")
        Log.AddText("Received Values                domain: " & domain, True, "GetEnabledAdUserDistinguishedNamesInDomain")
        ' The domain is required. Null and empty both throw ArgumentNullException before any
        ' directory access.
        If String.IsNullOrEmpty(domain) Then Throw New ArgumentNullException("domain", "A domain name was not specified.")

        Dim list As New List(Of String)()
        ' The searcher comes from the domain controller manager for that domain. When it comes
        ' back as Nothing, the method returns an empty list rather than throwing.
        Using searcher As DirectorySearcher = _domainControllerManager.GetDomainSearcher(domain, "")
            If searcher Is Nothing Then
                Log.AddText("Searcher is nothing", True, "GetEnabledAdUserDistinguishedNamesInDomain")
            Else
                searcher.SearchScope = SearchScope.Subtree
                searcher.PropertiesToLoad.Add("distinguishedName")
                ' A non-zero PageSize turns on paged searching, so FindAll keeps fetching pages of
                ' 1500 and returns every match instead of stopping at the server's result size
                ' limit.
                searcher.PageSize = 1500

                'NOTE:  1.2.840.113556.1.4.803 = LDAP_MATCHING_RULE_BIT_AND for userAccountControl (AND)
                searcher.Filter =
                    "(&(objectCategory=person)(objectClass=user)(sAMAccountType=805306368)(!(userAccountControl:1.2.840.113556.1.4.803:=2)))"
                ' The negated bitwise-AND clause drops entries that have bit 2 set in
                ' userAccountControl, the disabled-account flag. That is what limits the result to
                ' enabled users.
                Log.AddText(String.Format("Searcher Filter: {0}", searcher.Filter), True,
                            "GetEnabledAdUserDistinguishedNamesInDomain")

                Log.AddText("Searching for users", True, "GetEnabledAdUserDistinguishedNamesInDomain")
                ' The result collection holds unmanaged resources, so it is disposed by the Using
                ' block once the names have been copied out.
                Using results As SearchResultCollection = searcher.FindAll()
                    Log.AddText(String.Format("Number of Enabled AD users found in domain {0}: {1}", domain, results.Count),
                                True, "GetEnabledAdUserDistinguishedNamesInDomain")
                    For Each result As SearchResult In results
                        ' Only distinguishedName was requested, and it is single-valued, so the
                        ' first value of each result is the entry's name.
                        list.Add(result.Properties("distinguishedName")(0).ToString())
                    Next
                End Using
            End If
        End Using
        Log.AddText(
            String.Format("Returning list of {0} Enabled AD users account Distinguished Names from the domain {1}.",
                          list.Count, domain), True, "GetEnabledAdUserDistinguishedNamesInDomain")
        Return list

    End Function

#End Region

#Region "GetNumberOfPsmUsers"
    ''' <summary>
    ''' Counts PSM users. When a dedicated PSM group is enabled in the global settings, only that
    ''' group's user members are counted; otherwise every enabled user in the forest counts.
    ''' </summary>
    Public Overrides Function GetNumberOfPsmUsers() As Integer
        Log.AddHeader1("GetNumberOfPsmUsers")

        Dim total As Integer
        If Singleton.Instance().GetGlobalSettings().PsmUsersGroupEnabled Then
            Try
                Log.AddText("Calling GetGlobalSettings", True, "GetNumberOfPsmUsers")
                Dim _globalSettings As GlobalSettings = Singleton.Instance().GetGlobalSettings()
                Log.AddText("GlobalSettings loaded", True, "GetNumberOfPsmUsers")
                Using searcher As DirectorySearcher = GetRoleDirectorySearcher(Roles.PSM)
                    Log.AddText("Calling GetGroupMemberDistinguishedNames", True, "GetNumberOfPsmUsers")
                    ' Only users are counted. The empty last argument means no particular member
                    ' is being looked for, unlike the call in IsDistinguishedNameInGroup.
                    total = GetGroupMemberDistinguishedNames(searcher, True, False, MemberTypes.Users, "").Count
                End Using

            Catch ex As Exception
                Log.AddText("The specified PSM group could not be accessed in the directory.", True,
                            "GetNumberOfPsmUsers")
                ' Every failure in reaching or reading the PSM group is reported with this one
                ' fixed message.
                Throw New ApplicationException("The specified PSM group could not be accessed in the directory.")
            End Try
        Else
            ' Without a PSM group the count falls back to the enabled-user count, which carries
            ' its own single retry on COM errors.
            total = GetNumberOfEnabledAdUsersInForest()
        End If

        Log.AddText(String.Format("Returning total PSM users: {0}", total), True, "GetNumberOfPsmUsers")
        Return total
    End Function
#End Region

#Region "GetNumberOfMfaUsers"

    Public Overrides Function GetNumberOfMfaUsers() As Integer
        Log.AddHeader1("GetNumberOfMfaUsers")
        Dim domains As New List(Of String)

        Log.AddText("Getting Domains in Forest", True, "GetNumberOfMfaUsers")
        ' The domain list is copied into a local list before any task starts.
        domains.AddRange(_domainControllerManager.DomainDnsNames)
        Log.AddText(String.Format("Number of domains found: {0}", domains.Count), True, "GetNumberOfMfaUsers")

        Dim tasks As New List(Of Task(Of Integer))
        For Each domain As String In domains
            Log.AddText(String.Format("Adding task for domain: {0}", domain), True, "GetNumberOfMfaUsers")
            ' One task is started for each domain, so the domains are counted at the same time
            ' rather than one after another.
            tasks.Add(GetNumberOfMfaUsersInDomainAsync(domain))
        Next
        Log.AddText("Executing GetNumberOfMfaUsersInDomainAsync tasks.", True, "GetNumberOfMfaUsers")
        ' The caller blocks here until every domain task has finished. GetAwaiter().GetResult()
        ' rethrows the first task's exception directly rather than as an AggregateException. With
        ' no domains, WhenAll completes at once with an empty array and the total stays 0.
        Dim result() As Integer = Task.WhenAll(tasks.ToArray()).ConfigureAwait(False).GetAwaiter().GetResult()
        Log.AddText("GetNumberOfMfaUsersInDomainAsync tasks completed.", True, "GetNumberOfMfaUsers")
        Dim total As Integer = 0
        For Each i As Integer In result
            Log.AddText(String.Format("Found {0} MFA users.", i), True, "GetNumberOfMfaUsers")
            ' The per-domain counts are simply added. For example, domains with 10, 0 and 5 users
            ' give 15. The sum uses Integer arithmetic, which Visual Basic checks for overflow by
            ' default.
            total += i
        Next

        Log.AddText(String.Format("Returning total MFA users: {0}", total), True, "GetNumberOfMfaUsers")
        Return total
    End Function

#End Region

#Region "CurrentContextHasRoleRights"
    ''' <summary>
    ''' Returns True only when the current context can actually write the connection-point attribute
    ''' on the Administrators or Operators resource entry.
    ''' </summary>
    Public Overrides Function CurrentContextHasRoleRights(ByVal role As Roles) As Boolean
        ' Description: Determines whether the current context of the current user account has access
        '              to a role/group.  Essentially this is determined by whether the current
        '              context has permission to write to the attribute on the group that
        '              identifies it as a connection point.

        '              Since it is not possible to elevate privileges to write to an attribute, the best
        '              way to determine write permission through managed code is to actually attempt to
        '              write to the attribute and handle any exceptions.

        Log.AddHeader1("CurrentContextHasRoleRights")
        Log.AddText("Received Values                  role: " & role.ToString(), True, "CurrentContextHasRoleRights")

        Dim directoryEntry As DirectoryEntry
        Dim attributeName As String = LdapAttributeName
        Try
            ' Only Administrators and Operators map to an entry. The exceptions thrown for the
            ' other roles are raised inside this Try, so the Catch below turns them into a False
            ' result and an event log entry instead of letting them escape.
            Select Case role
                Case Roles.Administrators
                    directoryEntry = GetResourceDirectoryEntry(Resources.AdministratorHit)
                    Log.AddText(String.Format("directoryEntry set to: {0}", directoryEntry.Path), True, "CurrentContextHasRoleRights")
                Case Roles.Operators
                    directoryEntry = GetResourceDirectoryEntry(Resources.OperatorHit)
                    Log.AddText(String.Format("directoryEntry set to: {0}", directoryEntry.Path), True, "CurrentContextHasRoleRights")
                Case Roles.RADIUS, Roles.PSM
                    Log.AddText("Unsupported role provided. Throwing ApplicationException.", True, "CurrentContextHasRoleRights")
                    Throw New ApplicationException("Unsupported role provided.")

                Case Else
                    Log.AddText("Invalid role provided. Throwing ApplicationException.", True, "CurrentContextHasRoleRights")
                    Throw New ApplicationException("Invalid role provided.")
            End Select

            Log.AddText("Attempt to write to the directory entry to test permissions", True, "CurrentContextHasRoleRights")
            ' Writing a fresh GUID only changes the local property cache. The permission test
            ' itself happens at CommitChanges.
            directoryEntry.Properties(attributeName).Value = Guid.NewGuid().ToString()
            Log.AddText("Write complete", True, "CurrentContextHasRoleRights")
        Catch ex As Exception
            ' The entry is disposed here because this path returns before reaching the Finally
            ' block of the second Try.
            If directoryEntry IsNot Nothing Then directoryEntry.Dispose()
            EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("Unable to access connection point ({0}).{1}{2}", CInt(role), vbCrLf, ex.Message), EventLogEntryType.Warning, 2818)
            Log.AddText(String.Format("Error: {0}", ex), True, "CurrentContextHasRoleRights")
            Log.AddText("Return False", True, "CurrentContextHasRoleRights")
            Return False
        End Try

        Try
            Log.AddText("Committing changes", True, "CurrentContextHasRoleRights")
            ' A successful commit really stores the new GUID on the resource entry, so every True
            ' result leaves the attribute with a changed value.
            directoryEntry.CommitChanges()
            Log.AddText("Changes committed. Return True.", True, "CurrentContextHasRoleRights")
            Return True
        Catch ex As Exception
            Log.AddText(String.Format("Error: {0}", ex), True, "CurrentContextHasRoleRights")
        Finally
            ' This runs on every path out of the second Try, whether the commit succeeded or
            ' failed.
            If directoryEntry IsNot Nothing Then
                Log.AddText("Disposing Directory Object", True, "CurrentContextHasRoleRights")
                directoryEntry.Dispose()
            End If
        End Try
        Log.AddText("Return False", True, "CurrentContextHasRoleRights")
        Return False
    End Function

#End Region

#Region "AddAccountToRole"
    Public Overrides Sub AddAccountToRole(ByVal directPath As String, ByVal role As Roles)
        Log.AddHeader1("AddAccountToRole")
        Log.AddText("Received Values            directPath: " & directPath, True, "AddAccountToRole")
        Log.AddText("                                 role: " & role.ToString(), True, "AddAccountToRole")
        ' A null or empty path is rejected before the role group is opened.
        If String.IsNullOrEmpty(directPath) Then
            Log.AddText("Throwing ApplicationException", True, "AddAccountToRole")
            Throw New ApplicationException("Unable to add user to role as no DirectPath was specified.")
        End If

        Log.AddText("Calling GetRoleDirectoryEntry", True, "AddAccountToRole")
        Using entry As DirectoryEntry = GetRoleDirectoryEntry(role)
            Try
                Log.AddText("Invoke Add", True, "AddAccountToRole")
                ' The ADSI Add call on a group adds the member named by its directory path.
                ' Binding to the group happens inside GetRoleDirectoryEntry, outside this Try.
                entry.Invoke("Add", New Object() {directPath})
                Log.AddText("Invoke complete", True, "AddAccountToRole")
            Catch ex As Exception
                ' A failed Add is logged and then reported to the caller as an
                ' ApplicationException.
                Log.AddText(String.Format("Error: {0}", ex), True, "AddAccountToRole")
                ' The original exception is kept as the inner exception, and its message is passed
                ' through unchanged.
                Throw New ApplicationException(ex.Message, ex)
            End Try
        End Using
    End Sub
#End Region

#Region "IsDirectPathInRole"
    ''' <summary>
    ''' Reports whether the account at an LDAP path is a user member of the role's group. The path
    ''' is first reduced to a distinguished name.
    ''' </summary>
    Public Overrides Function IsDirectPathInRole(ByVal memberDirectPath As String, ByVal role As Roles) As Boolean
        Log.AddHeader1("IsDirectPathInRole")
        Log.AddText("Received Values      memberDirectPath: " & memberDirectPath, True, "IsDirectPathInRole")
        Log.AddText("                                 role: " & role.ToString(), True, "IsDirectPathInRole")
        If (String.IsNullOrEmpty(memberDirectPath)) Then
            Log.AddText("Throwing ApplicationException", True, "IsDirectPathInRole")
            Throw New ApplicationException("Unable to locate entry as no DirectPath was specified.")
        End If

        Dim inGroup As Boolean = False

        Dim memberPath As String = memberDirectPath.Remove(0, 7)
        Dim hostEnd As Integer = memberPath.IndexOf("/"c)
        ' A server part is cut off only when the first "/" comes before the first "=". For
        ' example, "dc1.corp.local/CN=User1,DC=corp,DC=local" yields "CN=User1,DC=corp,DC=local".
        ' A path with no server, such as "CN=User1,DC=corp,DC=local", is kept whole. That also
        ' covers a "/" that appears inside the name after an "=".
        Dim memberDistinguishedName As String = If(hostEnd >= 0 AndAlso memberPath.IndexOf("="c) > hostEnd, memberPath.Substring(hostEnd + 1), memberPath)
        Log.AddText(String.Format("memberDistinguishedName: {0}", memberDistinguishedName), True, "IsDirectPathInRole")
        Log.AddText("Calling GetRoleDirectorySearcher", True, "IsDirectPathInRole")
        Using searcher As DirectorySearcher = GetRoleDirectorySearcher(role)
            ' With no searcher for the role, the member is treated as not in the group rather than
            ' as an error.
            If searcher Is Nothing Then
                Log.AddText("GetRoleDirectorySearcher returned null. Returning false.", True, "IsDirectPathInRole")
                Return False
            End If

            ' The searcher is disposed by the Using block after the membership check, whatever the
            ' check returns.
            inGroup = IsDistinguishedNameInGroup(memberDistinguishedName, searcher)
        End Using
        Log.AddText(String.Format("Returning {0}", inGroup), True, "IsDirectPathInRole")
        Return inGroup
    End Function
    Private Function IsDistinguishedNameInGroup(ByVal memberDistinguishedName As String, ByVal groupDirectorySearcher As DirectorySearcher) As Boolean
        Log.AddHeader2("IsDistinguishedNameInGroup")
        Log.AddText("Received Values   memberDistinguishedName: " & memberDistinguishedName, True, "IsDistinguishedNameInGroup")
        Log.AddText("Calling GetGroupMemberDistinguishedNames", True, "IsDistinguishedNameInGroup")
        ' The member's name is passed along with the request, and only user members are collected.
        Dim members As List(Of String) = GetGroupMemberDistinguishedNames(groupDirectorySearcher, True, False, MemberTypes.Users, memberDistinguishedName)
        Log.AddText(String.Format("Role members found: {0}", members.Count), True, "IsDistinguishedNameInGroup")
        ' The match is ordinal and case-insensitive, so "cn=user1,dc=corp" matches
        ' "CN=User1,DC=corp". An empty member list gives False.
        Dim inGroup As Boolean = members.Contains(memberDistinguishedName, StringComparer.OrdinalIgnoreCase)
        Log.AddText(String.Format("Member {0} {1}found in group. Returning {2}", memberDistinguishedName, If(inGroup, "", "not "), inGroup), True, "IsDistinguishedNameInGroup")
        Return inGroup
    End Function
#End Region

#End Region
#Region "Fields"

    'This indicates wether the global settings object needs to be resaved to upgrade to a newer version ..

#End Region

End Class
