' Handles the directory-side work of an Active Directory connection: listing domains and
' containers, creating user settings, and resolving well-known SIDs. GetDomains and GetContainers
' pass their work to the shared domain controller manager. CreateUser loads the user and reads the
' enabled tag to decide whether settings already exist. For an external user with no AD account,
' it first creates a person object in a realm container. It then marks the user as existing and
' fully loaded, and saves it through SaveUser. GetWellKnownSid builds the requested SID from a
' domain's objectSid and caches Domain Admins per domain and Enterprise Admins once; CreateUser
' calls it to get the Domain Admins SID whose access rules it purges.
Imports System.DirectoryServices
Imports System.ServiceProcess
Imports System.Security.Principal
Imports System.Security.Cryptography.X509Certificates


Imports System.IO
Imports Fenrirex.Cryptography.Certificates
Imports System.DirectoryServices.ActiveDirectory
Imports System.Security.AccessControl
Imports Fenrirex.Enumerations


Partial Public Class ActiveDirectoryConnection
    Inherits AbstractConnection





    ''' <summary>
    ''' Nothing is looked up here beyond logging; the result is the manager's DomainDnsNames.
    ''' </summary>
    Public Overrides Function GetDomains() As Generic.List(Of String)
        Log.AddHeader1("GetDomains")

        Log.AddText("Getting Domains in Forest", True, "GetDomains")

        Return _domainControllerManager.DomainDnsNames

    End Function


    Public Overrides Function GetContainers(path As String) As Generic.List(Of Tuple(Of String, String, String))
        Dim domainController As DirectoryEntry
        If path.Contains("LDAP://") Then
            ' Passing Nothing for user and password binds with the current process credentials,
            ' and ServerBind tells ADSI the path names a server. The entry is disposed once its
            ' containers have been read.
            domainController = New DirectoryEntry(path, Nothing, Nothing, AuthenticationTypes.ServerBind)
            Using domainController
                Return _domainControllerManager.GetContainers(domainController)
            End Using

        ElseIf path.Contains(".") Then
            ' For a domain name, the entry comes from the manager's domain controller lookup
            ' instead of a direct bind.
            domainController = _domainControllerManager.GetDCdirectoryEntry(path)

        Else
            Throw New ArgumentException(String.Format("Invalid path provided: {0}", path), NameOf(path))

        End If


        Return _domainControllerManager.GetContainers(domainController)

    End Function


    Public Overrides Sub CreateUser(user As User)

        Log.AddHeader1("CreateUser")

        Log.AddText("Received Values    user object exists: " & (user IsNot Nothing).ToString, True, "CreateUser")


        ' Empty means no existing settings were found. "1" or "0" stop creation, and "2" leads to
        ' reading the stored password length.
        Dim fenrirexEnabled As String = String.Empty

        Try

            LoadUserAd(user)

        Catch e As Exception

            Log.AddText(String.Format("Error: {0}", e), True, "CreateUser")

            ' A failed load counts the same as a missing entry. fenrirexEnabled then stays
            ' empty, so the code goes on to create the object instead of reporting it as
            ' existing.
            user.DirectoryEntry = Nothing
            Log.AddText("User Directory Entry set to nothing", True, "CreateUser")

        End Try


        ' External users keep their tag in the external attribute and everyone else in the regular
        ' one. The tag parser extracts only the enabled field.
        If user.DirectoryEntry IsNot Nothing Then

            If user.ExternalUser Then
                fenrirexEnabled = GetDataInAttributeTag(user.DirectoryEntry.Properties(CustomLDAPAttributeEnabledExternal), LDAPdataType.FenrirexEnabled)
            Else
                fenrirexEnabled = GetDataInAttributeTag(user.DirectoryEntry.Properties(CustomLDAPAttributeEnabled), LDAPdataType.FenrirexEnabled)
            End If

        End If

        Log.AddText(String.Format("fenrirexEnabled: {0}", fenrirexEnabled), True, "CreateUser")


        ' Settings already present: a warning event 2800 is written and nothing in the directory
        ' is changed before the exception.
        If fenrirexEnabled = "1" OrElse fenrirexEnabled = "0" Then

            EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("Unable to create user account {0} as it already exists.", user), EventLogEntryType.Warning, 2800, user.AccountSid, New EventData)
            Log.AddText(String.Format("Unable to create settings for user account {0} as it already exists.", user), True, "CreateUser")
            Log.AddText("Throwing ApplicationException", True, "CreateUser")

            Throw New ApplicationException(String.Format("Unable to create settings for user account {0} as it already exists.", user))

        End If

        ' A separate User on the same path loads the protected data only so its PasswordLengthAD
        ' is carried into the save at the end.
        If (fenrirexEnabled = "2") Then
            Using protUser = New User(user.DirectPath)
                protUser.LoadProtected()
                user.PasswordLengthAD = protUser.PasswordLengthAD
            End Using
        End If

        ' When the AD account already exists, creation is skipped entirely and the code goes
        ' straight to marking and saving the settings. Only external users can have an object
        ' created; any other user without an AD account gets event 2807.
        If Not user.ExistsAD Then
            If user.ExternalUser Then
                ' Without the realms container no realm user can be placed, so event 2844 is
                ' logged and creation stops.
                If GetResourceDirectoryEntry(Resources.RealmsContainer) Is Nothing Then
                    EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("Unable to create user account {0} as the Realms Container could not be found.", user), EventLogEntryType.Warning, 2844, user.AccountSid, New EventData)
                    Log.AddText(String.Format("Unable to create user account {0} as the Realms Container could not be found.", user), True, "CreateUser")
                    Log.AddText("Throwing ApplicationException", True, "CreateUser")

                    Throw New ApplicationException(String.Format("Unable to create user account {0} as the Realms Container could not be found.", user))
                End If

                Log.AddText(String.Format("user AccountName: {0}", user.AccountName), True, "CreateUser")
                Log.AddText(String.Format("user Realm: {0}", user.Realm), True, "CreateUser")
                ' A new realm user ("realm\name") is made in its realm's container.
                If String.IsNullOrEmpty(user.DirectPath) Then user.DirectPath = RealmManager.GetRealmsTable().Find(Function(r) String.Equals(r.Item1, user.Realm, StringComparison.OrdinalIgnoreCase))?.Item2
                ' If no realm name matched in the lookup above, DirectPath is Nothing here and the
                ' 2846 branch runs.
                If (Not String.IsNullOrEmpty(user.AccountName)) AndAlso
                    (Not String.IsNullOrEmpty(user.DirectPath)) Then

                    Log.AddText("Getting Directory Entry from searcher", True, "CreateUser")
                    ' A missing target container throws without writing an event log entry.
                    If DirectoryEntry.Exists(user.DirectPath) Then
                        Using UserOU As New DirectoryEntry(user.DirectPath)

                            Log.AddText("Creating person object", True, "CreateUser")
                            ' The child is named CN=<AccountName> with class person. The first
                            ' CommitChanges creates the object so that its security descriptor
                            ' exists before it is edited.
                            user.DirectoryEntry = UserOU.Children.Add(String.Format("CN={0}", user.AccountName), "person")

                            Log.AddText("Commiting changes to create the object", True, "CreateUser")
                            user.DirectoryEntry.CommitChanges()

                            Try
                                ' S-1-5-11 is the well-known Authenticated Users SID. Its explicit
                                ' rules, and those of the primary domain's Domain Admins, are
                                ' purged from the new object. A failure here is only logged and
                                ' the created object is kept.
                                Dim sidAuthenticatedUsers = New System.Security.Principal.SecurityIdentifier("S-1-5-11")
                                Dim sidExternalUsers = GetWellKnownSid(WellKnownSidType.AccountDomainAdminsSid, _domainControllerManager.PrimaryDomainName)

                                user.DirectoryEntry.ObjectSecurity.PurgeAccessRules(sidAuthenticatedUsers)
                                user.DirectoryEntry.ObjectSecurity.PurgeAccessRules(sidExternalUsers)

                                user.DirectoryEntry.CommitChanges()

                            Catch ex As Exception
                                Log.AddText(String.Format("Error setting ACL: {0}", ex), True, "CreateUser")

                            End Try


                            ' DirectPath now points at the new object rather than its container,
                            ' so later saves address the user itself.
                            user.DirectPath = user.DirectoryEntry.Path
                        End Using

                    Else
                        Throw New ApplicationException(String.Format("Unable to create user account {0} as container to create it in does not exist.", user))
                    End If

                Else
                    EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("Unable to create user account {0} as either the Realm or Account Name were not specified.", user), EventLogEntryType.Warning, 2846, user.AccountSid, New EventData)
                    Log.AddText(String.Format("Unable to create user account {0} as either the Realm or Account Name were not specified.", user), True, "CreateUser")
                    Log.AddText("Throwing ApplicationException", True, "CreateUser")

                    Throw New ApplicationException(String.Format("Unable to create user account {0} as either the Realm or Account Name were not specified.", user))

                End If

            Else
                EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("Unable to create user account {0} as the AD account does not exist or is not an External User.", user), EventLogEntryType.Warning, 2807, user.AccountSid, New EventData)
                Log.AddText(String.Format("Unable to create user account {0} as the AD account does not exist or is not an External User.", user), True, "CreateUser")
                Log.AddText("Throwing ApplicationException", True, "CreateUser")

                Throw New ApplicationException(String.Format("Unable to create user account {0} as the AD account does not exist or is not an External User.", user))

            End If

        End If

        Log.AddText("Settings exists = True", True, "CreateUser")

        ' The flags are set before SaveUser so the user is treated as existing with both basic and
        ' protected data loaded.
        user.ExistsAD = True
        user.Exists = True
        user.LoadedBasic = True
        user.LoadedProtected = True

        ' The success event is written before saving, so it is logged even if SaveUser then
        ' throws.
        EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("The user account {0} has been successfully created.", user), EventLogEntryType.Information, 1805, user.AccountSid, New EventData)

        Log.AddText("Saving User", True, "CreateUser")
        SaveUser(user)

        Log.AddText("User saved", True, "CreateUser")

    End Sub


    ''' <summary>
    ''' Builds a well-known SID from a domain's SID, for example domain S-1-5-21-x-y-z with
    ''' AccountDomainAdminsSid gives S-1-5-21-x-y-z-512. Domain Admins results are cached per domain
    ''' and Enterprise Admins once. Any other type is searched on every call.
    ''' </summary>
    Public Overrides Function GetWellKnownSid(type As WellKnownSidType, Optional domain As String = "") As SecurityIdentifier
        Log.AddHeader1("GetWellKnownSid")
        Log.AddText("Received Values                  type: " & type.ToString, True, "GetWellKnownSid")
        Log.AddText("                               domain: " & domain, True, "GetWellKnownSid")

        ' Enterprise Admins always resolve against the forest root domain, whatever domain was
        ' passed. An empty domain also falls back to the root domain.
        If String.IsNullOrEmpty(domain) OrElse type = WellKnownSidType.AccountEnterpriseAdminsSid Then
            Log.AddText(String.Format("Reverting to root domain: {0}", _domainControllerManager.RootDomainName), True, "GetWellKnownSid")
            domain = _domainControllerManager.RootDomainName
        End If

        If type = WellKnownSidType.AccountDomainAdminsSid AndAlso _sidDomainAdmins.ContainsKey(domain) Then
            Log.AddText(String.Format("Cached entry found for AccountDomainAdminsSid in domain: {0}", domain), True, "GetWellKnownSid")
            Log.AddText(String.Format("Return: {0}", _sidDomainAdmins(domain)), True, "GetWellKnownSid")
            Return _sidDomainAdmins(domain)

        ElseIf type = WellKnownSidType.AccountEnterpriseAdminsSid AndAlso _sidEnterpriseAdmins IsNot Nothing Then
            Log.AddText("Cached entry found for AccountEnterpriseAdminsSid", True, "GetWellKnownSid")
            Log.AddText(String.Format("Return: {0}", _sidEnterpriseAdmins), True, "GetWellKnownSid")
            Return _sidEnterpriseAdmins

        End If


        Dim result As SecurityIdentifier = Nothing

        Try

            ' A base-scope search with a domain-class filter on the domain's distinguished name
            ' returns at most the domain head object, which carries objectSid.
            Using domainSearcher = _domainControllerManager.GetDomainSearcher(domain, "")

                domainSearcher.SearchScope = SearchScope.Base
                domainSearcher.PropertiesToLoad.Add("objectSid")
                domainSearcher.Filter = String.Format("(&(objectClass=domain)(distinguishedName={0}))", ActiveDirectoryTools.GetDistinguishedNameFromDNSdomain(domain))

                Dim frmResult = domainSearcher.FindOne
                ' objectSid is read as a binary SID starting at offset 0 of the byte array.
                Dim rootDomainSID = New SecurityIdentifier(CType(frmResult.Properties("objectSid")(0), Byte()), 0)

                result = New SecurityIdentifier(type, rootDomainSID)

            End Using

        Catch ex As Exception
            Log.AddText($"Unable to locate Domain Admins SID in Root Domain.{vbCrLf}  Error: {ex}{vbCrLf}", True, "GetWellKnownSid")
        End Try

        Select Case type

            Case WellKnownSidType.AccountDomainAdminsSid

                Log.AddText("AccountDomainAdminsSid has been cached", True, "GetWellKnownSid")
                ' A Nothing result is not cached, so a later call for the same domain searches
                ' again. The ContainsKey check above keeps Add from meeting an existing key on
                ' this path.
                If result IsNot Nothing Then _sidDomainAdmins.Add(domain, result)

            Case WellKnownSidType.AccountEnterpriseAdminsSid

                Log.AddText("AccountEnterpriseAdminsSid has been cached", True, "GetWellKnownSid")
                ' Nothing may be stored here, but the IsNot Nothing check above makes the next
                ' call search again in that case.
                _sidEnterpriseAdmins = result

        End Select

        Log.AddText(String.Format("Return: {0}", result), True, "GetWellKnownSid")
        Return result

    End Function

End Class
