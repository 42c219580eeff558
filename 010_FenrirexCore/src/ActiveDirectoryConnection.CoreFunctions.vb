' Handles three directory tasks for the Active Directory connection: removing a user's product
' data or account, fetching a table of users with one retry after a COM failure, and saving
' protected global settings as encrypted XML in a directory attribute. The methods share
' connection state held in fields: _domainControllerManager for server lookup, _keys and
' _symmetricKey for encryption, a cached _globalsettingsDirectoryEntry, and the
' _mustSaveGlobalSettings flag. SaveGlobalSettings needs its steps in a fixed order. Basic
' settings are saved first, then an encryption key must be available, then the settings entry is
' fetched or refreshed. After that the existing protected blob is read and updated, and the entry
' is committed only when something changed. Every step logs through Log, and outcomes also go to
' the Windows event log.
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Management
Imports Fenrirex.Common.BusinessLogic

Partial Public Class ActiveDirectoryConnection
    Inherits AbstractConnection

#Region " Constants "

    '   ====================================================================
    ' ///     The custom LDAP attribute in which the XML archive is saved via AD.
    '   --------------------------------------------------------------------

    '   ====================================================================
    ' ///     The custom LDAP attribute in which the Enabled authlogic is saved via AD.
    '   --------------------------------------------------------------------


#End Region

#Region " Private Variables "

    '   ====================================================================
    ' ///     the entity used to store global settings
    '   --------------------------------------------------------------------

    '   ====================================================================
    ' ///     Declare a DomainControllerManager object to return current 
    ' ///         security boundary information
    '   --------------------------------------------------------------------

    '   ====================================================================
    ' ///     Encryption keys loaded from LDAP
    '   --------------------------------------------------------------------

#End Region

#Region " Public Functions "


#Region " Users "


    '   ====================================================================
    ' ///     deletes a domain user from the directory
    '   --------------------------------------------------------------------
    '   Throws:
    '       System.ApplicationException
    '           When the user account cannot be deleted
    '   --------------------------------------------------------------------
    Public Overrides Sub DeleteUser(ByVal user As User)
        ' Deletion takes one of two forms depending on ExternalUser. An external user's whole
        ' directory object is removed from its parent container. A regular account keeps its
        ' object, and only the product attributes are emptied and committed. A user not found in
        ' AD is logged and the method returns without error.
        Log.AddHeader1("DeleteUser")
        Log.AddText("Received Values    user object exists: " & (user IsNot Nothing).ToString, True, "DeleteUser")

        Log.AddText(String.Format("LoadedBasic: {0}", user.LoadedBasic), True, "DeleteUser")
        ' Basic details are loaded only when missing, because ExistsAD, ExternalUser and
        ' DirectoryEntry, read below, depend on them.
        If Not user.LoadedBasic Then LoadUserBasic(user)

        Log.AddText(String.Format("ExistsAD: {0}", user.ExistsAD), True, "DeleteUser")
        If user.ExistsAD Then
            Try
                Log.AddText(String.Format("ExternalUser: {0}", user.ExternalUser), True, "DeleteUser")

                If user.ExternalUser = True Then
                    ' Parent yields a separate DirectoryEntry for the container, which the Using
                    ' block disposes once Remove has run. Children.Remove deletes the object on
                    ' the server directly, so this branch needs no CommitChanges call.
                    Using siblingDirectoryEntry As DirectoryEntry = user.DirectoryEntry.Parent
                        '   the user has been used for a sibling domain user
                        '   this person needs to also be deleted
                        Log.AddText(String.Format("Deleting person object for the user account {0}.", user), True, "DeleteUser")
                        siblingDirectoryEntry.Children.Remove(user.DirectoryEntry)
                    End Using
                Else
                    Log.AddText(String.Format("Deleting entries for the user account {0}.", user), True, "DeleteUser")

                    '   update user attribute to empty for Enabled and for all forms of authlogic protection
                    Log.AddText("UpdateDataInAttribute FenrirexEnabled to Empty", True, "DeleteUser")
                    ' The Enabled flag has its own attribute. The eight calls after it all target
                    ' the same XML attribute and differ only in the LDAPdataType passed, so each
                    ' form of authlogic protection needs its own call here, and a new form would
                    ' need another one.
                    SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeEnabled), String.Empty, LDAPdataType.FenrirexEnabled)

                    Log.AddText("UpdateDataInAttribute CoreUser to Empty", True, "DeleteUser")
                    SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeXml), String.Empty, LDAPdataType.CoreUser)

                    Log.AddText("UpdateDataInAttribute CoreUserProtected to Empty", True, "DeleteUser")
                    SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeXml), String.Empty, LDAPdataType.CoreUserProtected)

                    Log.AddText("UpdateDataInAttribute PinGridUser to Empty", True, "DeleteUser")
                    SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeXml), String.Empty, LDAPdataType.PinGridUser)

                    Log.AddText("UpdateDataInAttribute PinGridUserProtected to Empty", True, "DeleteUser")
                    SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeXml), String.Empty, LDAPdataType.PinGridUserProtected)

                    Log.AddText("UpdateDataInAttribute PinPhraseUser to Empty", True, "DeleteUser")
                    SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeXml), String.Empty, LDAPdataType.PinPhraseUser)

                    Log.AddText("UpdateDataInAttribute PinPhraseUserProtected to Empty", True, "DeleteUser")
                    SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeXml), String.Empty, LDAPdataType.PinPhraseUserProtected)

                    Log.AddText("UpdateDataInAttribute PinPassUser to Empty", True, "DeleteUser")
                    SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeXml), String.Empty, LDAPdataType.PinPassUser)

                    Log.AddText("UpdateDataInAttribute PinPassUserProtected to Empty", True, "DeleteUser")
                    SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeXml), String.Empty, LDAPdataType.PinPassUserProtected)

                    Log.AddText("UpdateDataInAttribute YubiKeyOtpUserProtected to Empty", True, "DeleteUser")
                    SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeXml), String.Empty, LDAPdataType.YubiKeyOtpUserProtected)

                    Log.AddText("Committing changes", True, "DeleteUser")
                    ' The attribute updates above are only staged on the DirectoryEntry until this
                    ' call writes them together. If it throws, control goes to the Catch and no
                    ' success event is written.
                    user.DirectoryEntry.CommitChanges()
                    Log.AddText("Changes committied", True, "DeleteUser")

                End If

                Log.AddText(String.Format("The user account {0} has been successfully deleted.", user), True, "DeleteUser")
                ' The identity is logged because the event log write below runs under the current
                ' Windows account.
                Log.AddText(String.Format("Writing event log using calling user context : {0}.", System.Security.Principal.WindowsIdentity.GetCurrent.Name), True, "DeleteUser")
                ' Both deletion branches reach this success entry. It carries the account SID, so
                ' the event can be matched to the account even after the object is gone.
                EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("The user account {0} has been successfully deleted.", user), EventLogEntryType.Information, EventLogs.Events.Use.UserCoreDeleted, user.AccountSid, New EventData)

            Catch ex As Exception
                ' The failure is recorded in the event log before the exception is replaced, so
                ' the event log keeps the details even if the caller ignores the exception.
                EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("Unable to delete user account {0}.{1}{2}", user, vbNewLine, ex.Message), EventLogEntryType.Error, EventLogs.Events.Use.UserCoreDeleteFail, user.AccountSid, New EventData)
                Log.AddText(String.Format("Error: {0}", ex), True, "DeleteUser")
                Log.AddText("Throwing ApplicationException", True, "DeleteUser")
                ' Callers receive an ApplicationException whose text repeats the event log
                ' message. The original exception is not attached as its InnerException.
                Throw New ApplicationException(String.Format("Unable to delete user account {0}.{1}{2}", user, vbNewLine, ex.Message))
            End Try

        Else
            ' A missing account counts as already deleted, so repeated deletes of the same user
            ' complete quietly.
            Log.AddText(String.Format("The user account {0} does not exist, nothing to delete.", user), True, "DeleteUser")
        End If

    End Sub

    '   ====================================================================
    ' ///	Retrieve domain users from LDAP
    '   --------------------------------------------------------------------
    '   Throws:
    '       System.DirectoryServices.ActiveDirectory.ActiveDirectoryOperationException
    '           When attempt to retrieve users failed
    '   --------------------------------------------------------------------
    Public Overrides Function GetUsersTable(path As String, search As String, lic As Products) As String(,)
        ' Wraps GetUsersTableUnhandled with at most one retry. A COMException on the first attempt
        ' causes a server reset and a second attempt. Any other exception is wrapped at once in
        ' ActiveDirectoryOperationException, keeping the original as inner exception. For example,
        ' if the first call throws a COMException, restart becomes True, Reset runs, and a second
        ' call that succeeds supplies the returned array.
        Log.AddHeader1("GetUsersTable")
        Log.AddText("Received Values                  path: " & path, True, "GetUsersTable")
        Log.AddText("                               search: " & search, True, "GetUsersTable")
        Log.AddText("                                  lic: " & lic.ToString, True, "GetUsersTable")

        ' restart starts as False, so the retry block runs only when the first attempt raised a
        ' COMException.
        Dim restart As Boolean
        Dim results As String(,) = Nothing

        Try
            Log.AddText("Calling GetUsersTableUnhandled", True, "GetUsersTable")
            results = GetUsersTableUnhandled(path, search, lic)
        Catch ex As Runtime.InteropServices.COMException
            Log.AddText(String.Format("Error: {0}", ex), True, "GetUsersTable")
            restart = True
        Catch ex As Exception
            Log.AddText(String.Format("Error: {0}", ex), True, "GetUsersTable")
            Throw New ActiveDirectoryOperationException(String.Format("Unable to retrieve users from Active Directory: {0}", ex.Message), ex)
        End Try

        Log.AddText(String.Format("retry: {0}", restart), True, "GetUsersTable")
        If restart Then
            '   Calling the Reset method causes the DomainControllerManager object
            '   to clear the current list of global catalog server names or domain controller server names. 
            '   This ensures that new server names are retrieved when the cached names expire.

            Log.AddText("Calling Reset", True, "GetUsersTable")
            ' Reset is called only after a failure, so successful calls keep using the cached
            ' server names.
            _domainControllerManager.Reset()
            Log.AddText("Current server names have been reset", True, "GetUsersTable")

            Try
                Log.AddText("Calling GetUsersTableUnhandled attempt #2", True, "GetUsersTable")
                ' On this second attempt every exception type, COMException included, is wrapped
                ' and thrown, so there is never a third attempt.
                results = GetUsersTableUnhandled(path, search, lic)
            Catch ex As Exception
                Log.AddText(String.Format("Error: {0}", ex), True, "GetUsersTable")
                Throw New ActiveDirectoryOperationException(String.Format("Unable to retrieve users from Active Directory after two attempts: {0}", ex.Message), ex)
            End Try
        End If

        Log.AddText("Returning Domain Users Array", True, "GetUsersTable")
        ' Each path that reaches this line has assigned results from a GetUsersTableUnhandled
        ' call, because every failure path throws instead.
        Return results

    End Function


#End Region

#Region " Global Settings "

    '   ====================================================================
    ' ///     Save the global settings object into Active Directory
    '   --------------------------------------------------------------------
    '   Throws:
    '       System.DirectoryServices.DirectoryServicesCOMException
    '           when desired value cannot be set on the server
    '       System.ApplicationException
    '           when the Global Settings cannot be saved
    '   --------------------------------------------------------------------
    Public Overrides Sub SaveGlobalSettings(ByVal globalSettings As GlobalSettings)
        ' Writes the protected part of the global settings into the directory, and commits only
        ' when a value differs from what is stored. Failures are logged to the event log and
        ' surface as ApplicationException, except commit errors, which are rethrown as they are.
        Log.AddHeader1("SaveGlobalSettings")
        Log.AddText("Received Values globalSettings exists: " & (globalSettings IsNot Nothing).ToString, True, "SaveGlobalSettings")

        '   save various global settings
        Log.AddText("Calling SaveGlobalSettingsBasic()", True, "SaveGlobalSettings")
        ' This runs before the key check below, so basic settings are saved even when the method
        ' later throws for lack of a key.
        SaveGlobalSettingsBasic(globalSettings)

        ' The first certificate and its key come with these settings (the certificate wizard).
        If _keys IsNot Nothing AndAlso _keys.Count = 0 Then
            LoadSymmetricKey(globalSettings)
            If Not String.IsNullOrEmpty(_symmetricKey) Then _keys.Add(_symmetricKey)
        End If

        '   determine whether to continue
        If _keys Is Nothing OrElse _keys.Count = 0 Then
            Log.AddText("SaveGlobalSettings could not continue. Symmetric encryption key was not loaded.", True, "SaveGlobalSettings")
            Throw New ApplicationException("SaveGlobalSettings could not continue. Symmetric encryption key was not loaded.")
        End If

        '   this instance will carry the call to save if necessary
        Dim modified As Boolean
        Dim ldapAttribute As String = LdapAttributeName
        Dim lpXMLFenrirexGlobalSettingsProtected As String

        '   load the directory object so that we can retrieve the current xml value
        '   then retrieve that value from the directory entry
        Try
            ' The entry is cached in a field across calls. The first call creates it, and later
            ' calls refresh its property cache so the protected blob read below reflects current
            ' server values.
            If _globalsettingsDirectoryEntry Is Nothing Then
                Log.AddText("Global Settings Directory Entry is nothing", True, "SaveGlobalSettings")
                Log.AddText("Get Global Settings Directory Entry", True, "SaveGlobalSettings")
                _globalsettingsDirectoryEntry = GetResourceDirectoryEntry(Resources.GlobalSettings)
            Else
                Try
                    Log.AddText("Refresh Global Settings Directory Entry cache", True, "SaveGlobalSettings")
                    _globalsettingsDirectoryEntry.RefreshCache()
                Catch ex As Exception
                    Log.AddText(String.Format("Error: {0}", ex), True, "SaveGlobalSettings")

                    ' A failed refresh means the cached entry's location is no longer reachable. A
                    ' fresh entry is fetched and stored before the old one is disposed, and a
                    ' warning records both paths.
                    Dim oldPath As String = _globalsettingsDirectoryEntry.Path
                    Dim oldEntry As DirectoryEntry = _globalsettingsDirectoryEntry
                    Log.AddText("oldPath: " & oldPath, True, "SaveGlobalSettings")

                    Log.AddText("Get Global Settings Directory Entry", True, "SaveGlobalSettings")
                    _globalsettingsDirectoryEntry = GetResourceDirectoryEntry(Resources.GlobalSettings)
                    oldEntry.Dispose()

                    EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("The Global Application settings location ({0}) is no longer available. A refreshed path ({1}) will be used.", oldPath, _globalsettingsDirectoryEntry.Path), EventLogEntryType.Warning, EventLogs.Events.Use.ADfenrirexGlobalsSpecificDCcanNolongerbeFound)
                End Try
            End If
        Catch ex As Exception
            ' This outer handler catches failures of GetResourceDirectoryEntry on either path,
            ' including the re-fetch inside the inner Catch.
            EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("Unable to save Global Application settings.{0}{1}", vbNewLine, ex.Message), EventLogEntryType.Error, EventLogs.Events.Use.ADfenrirexGlobalsUnableToSave)
            Log.AddText(String.Format("Error: {0}", ex), True, "SaveGlobalSettings")
            Log.AddText("Throwing ApplicationException", True, "SaveGlobalSettings")
            Throw New ApplicationException(String.Format("Unable to save Global Application settings:{0}{1}", vbNewLine, ex.Message))
        End Try

        '   retrieve protected global settings
        Log.AddText("Getting ProtectedGlobal Settings data", True, "SaveGlobalSettings")
        ' The current encrypted blob is read first, so values not assigned below are carried over
        ' from what is already stored.
        lpXMLFenrirexGlobalSettingsProtected = GetDataInAttributeTag(_globalsettingsDirectoryEntry.Properties(ldapAttribute), LDAPdataType.GlobalSettingsProtected)
        Log.AddText(String.Format("XMLFenrirexGlobalSettingsProtected: {0} characters", Len(lpXMLFenrirexGlobalSettingsProtected)), True, "SaveGlobalSettings")

        '   Populate the object to be updated in the directory & update the object's 
        '       properties if we must save
        Try
            '   load data from xml into object
            Dim protectedSettings As XmlBlobGlobalSettingsProtected
            Try
                Log.AddText("Create new XMLblob from existing data", True, "SaveGlobalSettings")
                ' The stored blob is decrypted with every key in _keys. If construction fails, for
                ' example because the attribute holds no readable blob, an empty blob is used. The
                ' save then continues, but any earlier protected content is replaced instead of
                ' merged.
                protectedSettings = New XmlBlobGlobalSettingsProtected(lpXMLFenrirexGlobalSettingsProtected, _keys)
            Catch ex As Exception
                Log.AddText(String.Format("Error: {0}", ex), True, "SaveGlobalSettings")
                Log.AddText("Create new XMLblob from blank object", True, "SaveGlobalSettings")
                protectedSettings = New XmlBlobGlobalSettingsProtected(String.Empty, _keys)
            End Try

            '   set received parameters into object to be saved.
            '   each of these property sets inside the xml object is checked for changes
            protectedSettings.SMTPUsername = globalSettings.SMTPUsername
            Log.AddText("XML SMTPUsername set to: " & protectedSettings.SMTPUsername, True, "SaveGlobalSettings")
            protectedSettings.SMTPPassword = globalSettings.SMTPPassword
            Log.AddTextLength("XML SMTPPassword set to: {0} characters", protectedSettings.SMTPPassword, True)
            protectedSettings.SMSProviders = globalSettings.SMSProviders
            Log.AddText("XML SMSProviders set to: {0} entries", protectedSettings.SMSProviders, True, "SaveGlobalSettings")
            protectedSettings.MfaActivationCode = globalSettings.MfaActivationCode
            Log.AddText("XML MfaActivationCode set to: " & protectedSettings.MfaActivationCode, True, "SaveGlobalSettings")
            protectedSettings.PsmActivationCode = globalSettings.PsmActivationCode
            Log.AddText("XML PsmActivationCode set to: " & protectedSettings.PsmActivationCode, True, "SaveGlobalSettings")
            protectedSettings.CmsSettings = globalSettings.CmsSettings
            Log.AddText("XML CmsSettings set to: " & protectedSettings.CmsSettings.ToString, True, "SaveGlobalSettings")

            ' Applications and ExternalSettingsValues are assigned like the scalar settings. A
            ' change in any of them counts toward protectedSettings.Modified.
            protectedSettings.Applications = globalSettings.Applications
            Log.AddText("Added application values to xml blob.", True, "SaveGlobalSettings")

            protectedSettings.ExternalSettingsValues = globalSettings.ExternalSettingsValues
            Log.AddText("Modified: " & modified.ToString, True, "SaveGlobalSettings")

            ' Only changed values cause a write. Saving identical settings twice leaves Modified
            ' False on the second call, so neither the attribute nor the entry is touched, and
            ' _mustSaveGlobalSettings keeps its current value.
            If protectedSettings.Modified Then
                '   save
                Log.AddText("Calling UpdateDataInAttribute", True, "SaveGlobalSettings")
                ' GetXMLdataEncrypted serializes and encrypts the blob with the keys given to its
                ' constructor. The result is stored under the GlobalSettingsProtected tag of the
                ' attribute.
                SetDataInAttribute(_globalsettingsDirectoryEntry.Properties(ldapAttribute), protectedSettings.GetXMLdataEncrypted, LDAPdataType.GlobalSettingsProtected)
                modified = True
                Log.AddText(String.Format("Modified set to: {0}", modified), True, "SaveGlobalSettings")
            End If


        Catch ex As Exception
            ' Failures while building or encrypting the protected settings are logged, written
            ' to the event log and thrown as an ApplicationException. Nothing is committed in
            ' that case, because modified stays False unless the SetDataInAttribute call
            ' completed.
            EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("Unable to save Protected Global Settings information.{0}{1}", vbNewLine, ex.Message), EventLogEntryType.Error, EventLogs.Events.Use.ADfenrirexGlobalSettingsSaveProtectedXMLFail1)
            Log.AddText("Unable to save Protected Global Settings information.", True, "SaveGlobalSettings")
            Log.AddText(String.Format("Error: {0}", ex), True, "SaveGlobalSettings")
            Log.AddText("Throwing ApplicationException", True, "SaveGlobalSettings")
            Throw New ApplicationException(String.Format("Unable to save Protected Global Settings information:{0}{1}", vbNewLine, ex.Message))
        End Try
        Log.AddText("Modified: " & modified.ToString, True, "SaveGlobalSettings")


        '   commit changes if necessary
        If modified Then
            ' Like DeleteUser, this stages attribute changes on the entry and sends them to the
            ' server only through CommitChanges.
            Try
                Log.AddText("Committing changes", True, "SaveGlobalSettings")
                _globalsettingsDirectoryEntry.CommitChanges()
                Log.AddText("Changes committied", True, "SaveGlobalSettings")
                EventLog.WriteEntry(EventLogs.FenrirexAD, "The Global Application Settings have been successfully saved.", EventLogEntryType.Information, EventLogs.Events.Use.ADfenrirexGlobalSettingsSaveSuccessful1)
                ' The flag is cleared only after a successful commit, so a failed commit leaves it
                ' unchanged.
                _mustSaveGlobalSettings = False
                Log.AddText(String.Format("_mustSaveGlobalSettings set to: {0}", _mustSaveGlobalSettings), True, "SaveGlobalSettings")
            Catch ex As Exception
                EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("An error occurred saving Global Settings protected information.{0}{1}", vbNewLine, ex.Message), EventLogEntryType.Error, EventLogs.Events.Use.ADfenrirexGlobalSettingsSaveFailedtoSaveProtectedXML)
                Log.AddText(String.Format("Error: {0}", ex), True, "SaveGlobalSettings")
                Log.AddText("Throwing existing exception", True, "SaveGlobalSettings")
                ' The original exception is rethrown without wrapping, so callers can receive the
                ' directory exception type named in the header rather than ApplicationException.
                Throw ex
            End Try
        End If
    End Sub


#End Region


#End Region


End Class
