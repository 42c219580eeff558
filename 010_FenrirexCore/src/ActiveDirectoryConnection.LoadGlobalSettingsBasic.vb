Imports System.DirectoryServices
Imports Fenrirex.Common

Partial Public Class ActiveDirectoryConnection
    Inherits AbstractConnection

    ''' <summary>
    ''' Fills the caller's globalSettings object from the directory. It finds or refreshes the
    ''' cached global settings entry, sets the directory ID from the forest configuration, reads the
    ''' stored settings blob, and copies each value across. It then checks the schema version and,
    ''' if any guarded PIN read failed, loads defaults. Nothing is returned. All results land on
    ''' globalSettings and on this connection's _globalsettingsDirectoryEntry and
    ''' _adUsernameCustomAttribute fields, so repeated calls on one connection share the cached
    ''' entry.
    ''' </summary>
    Public Overrides Sub LoadGlobalSettingsBasic(ByVal globalSettings As GlobalSettings)
        Log.AddHeader1("LoadGlobalSettingsBasic")
        ' The argument is only logged here, not checked. A Nothing globalSettings goes on until
        ' SetDirectoryId is called on it inside the first Try. The exception raised there is
        ' reported as event 3815 and rethrown as an ApplicationException.
        Log.AddText("Received Values globalSettings exists: " & (Not globalSettings Is Nothing).ToString, True, "LoadGlobalSettingsBasic")

        ' This Try covers only locating the entry and setting the directory ID. Any failure in it
        ' becomes event 3815 plus an ApplicationException that carries the original as its inner
        ' exception.
        Try
            ' Get the global settings directory entry
            If _globalsettingsDirectoryEntry Is Nothing Then
                ' These two log lines are written only on the first-load path, and the refresh
                ' path below logs its own step, so the text log shows which branch ran.
                Log.AddText("Global Settings Directory Entry is currently nothing", True, "LoadGlobalSettingsBasic")
                Log.AddText("Get Global Settings Directory Entry", True, "LoadGlobalSettingsBasic")
                ' This is the first lookup for this connection. Later calls reuse the cached entry
                ' and take the refresh branch below.
                _globalsettingsDirectoryEntry = GetResourceDirectoryEntry(Resources.GlobalSettings)

                ' On first load, a failed search is turned into an exception so that the outer
                ' handler logs and rethrows it. This means _globalsettingsDirectoryEntry is never
                ' left as Nothing past this block.
                If _globalsettingsDirectoryEntry Is Nothing Then
                    Throw New NullReferenceException("A Global Settings Directory Entry could not be found after an AD search.")
                End If
            Else
                ' The entry already exists from an earlier call. RefreshCache reloads its property
                ' values so that the blob read below reflects current directory data, not the
                ' values cached at first load.
                Try
                    ' RefreshCache is called on every call after the first, so each load reads the
                    ' entry's properties from the directory again, even when nothing there has
                    ' changed.
                    Log.AddText("Refresh Global Settings Directory Entry cache", True, "LoadGlobalSettingsBasic")
                    _globalsettingsDirectoryEntry.RefreshCache()
                Catch ex As Exception
                    ' A refresh failure is not passed on. It goes to the text log only, and the
                    ' method recovers by locating the entry again. The event log records the
                    ' outcome as a warning, not the original error.
                    Log.AddText($"Error: {ex}", True, "LoadGlobalSettingsBasic")
                    ' The old path must be captured before the field is reassigned on the next
                    ' lines, or the warning could not report it.
                    Dim oldPath As String = _globalsettingsDirectoryEntry.Path
                    ' The old entry is kept in a local so it can be disposed once the field points
                    ' at the replacement. If the new lookup throws, the assignment never happens:
                    ' the field still holds the old entry and nothing is disposed.
                    Dim oldEntry As DirectoryEntry = _globalsettingsDirectoryEntry
                    Log.AddText($"oldPath: {oldPath}", True, "LoadGlobalSettingsBasic")
                    Log.AddText("Get Global Settings Directory Entry", True, "LoadGlobalSettingsBasic")
                    ' If this lookup also fails, the exception leaves the inner handler and is
                    ' reported by the outer one as event 3815.
                    _globalsettingsDirectoryEntry = GetResourceDirectoryEntry(Resources.GlobalSettings)
                    ' Disposal comes after the reassignment. If GetResourceDirectoryEntry returns
                    ' Nothing instead of throwing, the old entry is still disposed and the field
                    ' is left as Nothing. Reading Path on the next line then throws, and the outer
                    ' handler reports event 3815. The following call sees Nothing and takes the
                    ' first-load branch.
                    oldEntry.Dispose()
                    Dim newPath As String = _globalsettingsDirectoryEntry.Path
                    Log.AddText($"newPath: {newPath}", True, "LoadGlobalSettingsBasic")
                    ' Warning 2822 is written only on this recovery path, after a replacement
                    ' entry was found and its path read. For example, a refresh failure followed
                    ' by a successful lookup gives one 2822 entry showing both the old and the new
                    ' path, and the load then carries on normally.
                    EventLog.WriteEntry(EventLogs.FenrirexAD, $"The Global Settings location ({oldPath}) is no longer available. A refreshed path ({newPath}) will be used.", EventLogEntryType.Warning, 2822)
                End Try
            End If

            Log.AddText("Calling GetForestConfigurationGuid()", True, "LoadGlobalSettingsBasic")
            ' The directory ID comes from the forest configuration, not from the blob. It is set
            ' even when the blob later turns out to be empty.
            Dim directoryId As String = _domainControllerManager.GetForestConfigurationGuid
            Log.AddText($"Calling SetDirectoryId({directoryId})", True, "LoadGlobalSettingsBasic")
            ' This is the first point where globalSettings is used for anything but logging, so it
            ' is where a Nothing argument fails. The next line reads the value back through
            ' DirectoryID, so it shows what the object stored rather than the local.
            globalSettings.SetDirectoryId(directoryId)
            Log.AddText($"DirectoryID set to: {globalSettings.DirectoryID}", True, "LoadGlobalSettingsBasic")
        Catch ex As Exception
            ' The event log entry carries only the message, while the text log on the next line
            ' records the full exception. The rethrow wraps the original as its inner exception.
            EventLog.WriteEntry(EventLogs.FenrirexAD, $"Unable to load Global Application settings.{vbCrLf}{ex.Message}", EventLogEntryType.Error, 3815)
            Log.AddText($"Error: {ex}", True, "LoadGlobalSettingsBasic")
            Log.AddText("Throwing ApplicationException", True, "LoadGlobalSettingsBasic")
            Throw New ApplicationException($"Unable to load Global Settings.{vbCrLf}{ex.Message}", ex)
        End Try

        ' From here on the method works against _globalsettingsDirectoryEntry. Whenever the block
        ' above finished without throwing, that field holds an entry on every branch: it was
        ' checked on first load, it was already set before a successful refresh, and its Path was
        ' read after a recovery.
        Log.AddText("Getting Global Settings data", True, "LoadGlobalSettingsBasic")
        ' This read is outside both Try blocks, so an exception here goes straight to the caller
        ' with no event log entry. The result's Length is read next, so it must not be Nothing.
        Dim XMLFenrirexGlobalSettings As String = GetDataInAttributeTag(_globalsettingsDirectoryEntry.Properties(LdapAttributeName), LDAPdataType.GlobalSettings)

        ' Only the character count is logged here, not the blob text itself.
        Log.AddText($"XMLFenrirexGlobalSettings: {XMLFenrirexGlobalSettings.Length} characters", True, "LoadGlobalSettingsBasic")
        Log.AddText("Calling SetXml", True, "LoadGlobalSettingsBasic")
        ' SetXml runs before the length test, so an empty blob is still stored on the object. In
        ' that case the If below is skipped entirely: no field is copied, no schema check runs,
        ' and no defaults are loaded.
        globalSettings.SetXml(XMLFenrirexGlobalSettings)

        ' The test is on length only. Whitespace or malformed text still enters this branch and is
        ' left to the parser in the Try below.
        If XMLFenrirexGlobalSettings.Length > 0 Then
            ' This is set only by the four guarded PinPhrase and PinPass reads below. A failure in
            ' any one of them still lets the remaining fields load, and the fallback to defaults
            ' happens once, at the end.
            Dim loadDefaults As Boolean = False

            ' Only five reads in this block have their own Try: SMTPFromAddress and the four PIN
            ' reads. Any other assignment that throws ends the whole copy at that field. Earlier
            ' fields stay assigned on globalSettings and later ones are not touched. Neither the
            ' schema check nor the defaults run.
            Try
                Log.AddText("Create new XMLblob from existing data", True, "LoadGlobalSettingsBasic")
                ' Parsing the blob happens inside this Try, so an unreadable blob ends in event
                ' 3816 rather than a partial silent load.
                Dim xmlBlobGlobalSettings As XmlBlobGlobalSettings = New XmlBlobGlobalSettings(XMLFenrirexGlobalSettings)

                ' Each field follows the same two steps: assign from the parsed blob, then log the
                ' value read back through the globalSettings property. The log therefore shows
                ' what the object holds after its setter ran. This method makes no range check on
                ' the lockout values or most others. The exceptions are the hash level, the schema
                ' version and the guarded PIN reads further down.
                globalSettings.LockoutDuration = xmlBlobGlobalSettings.LockoutDuration
                Log.AddText("LockoutDuration set to: " & globalSettings.LockoutDuration, True, "LoadGlobalSettingsBasic")

                globalSettings.LockoutThreshold = xmlBlobGlobalSettings.LockoutThreshold
                Log.AddText("LockoutThreshold set to: " & globalSettings.LockoutThreshold, True, "LoadGlobalSettingsBasic")

                globalSettings.LockoutReset = xmlBlobGlobalSettings.LockoutReset
                Log.AddText("LockoutReset set to: " & globalSettings.LockoutReset, True, "LoadGlobalSettingsBasic")

                ' The self-service permissions are copied one by one with no dependency between
                ' them. For example, SspUnlockMasterAccountOnPasswordReset is copied whatever
                ' SspAllowUnlockMasterAccount holds.
                globalSettings.SspAllowResetAdPassword = xmlBlobGlobalSettings.SspAllowResetAdPassword
                Log.AddText("SspAllowResetAdPassword set to: " & globalSettings.SspAllowResetAdPassword.ToString, True, "LoadGlobalSettingsBasic")

                globalSettings.SspAllowUnlockMasterAccount = xmlBlobGlobalSettings.SspAllowUnlockMasterAccount
                Log.AddText("SspAllowUnlockMasterAccount set to: " & globalSettings.SspAllowUnlockMasterAccount.ToString, True, "LoadGlobalSettingsBasic")

                globalSettings.SspUnlockMasterAccountOnPasswordReset = xmlBlobGlobalSettings.SspUnlockMasterAccountOnPasswordReset
                Log.AddText("SspUnlockMasterAccountOnPasswordReset set to: " & globalSettings.SspUnlockMasterAccountOnPasswordReset.ToString, True, "LoadGlobalSettingsBasic")

                globalSettings.SspAllowUpdateMobilePhoneNumber = xmlBlobGlobalSettings.SspAllowUpdateMobilePhoneNumber
                Log.AddText("SspAllowUpdateMobilePhoneNumber set to: " & globalSettings.SspAllowUpdateMobilePhoneNumber.ToString, True, "LoadGlobalSettingsBasic")

                globalSettings.SspAllowTokenDeviceChange = xmlBlobGlobalSettings.SspAllowTokenDeviceChange
                Log.AddText("AllowTokenDeviceChange set to: " & globalSettings.SspAllowTokenDeviceChange.ToString, True, "LoadGlobalSettingsBasic")

                ' SspUrl is assigned and logged in full. This method does not parse or check it.
                globalSettings.SspUrl = xmlBlobGlobalSettings.SspUrl
                Log.AddText("SspUrl set to: " & globalSettings.SspUrl, True, "LoadGlobalSettingsBasic")

                globalSettings.SspDevicelessMfa = xmlBlobGlobalSettings.SspDevicelessMfa
                Log.AddText("SspDevicelessMfa set to: " & globalSettings.SspDevicelessMfa, True, "LoadGlobalSettingsBasic")

                globalSettings.SspPasswordReset = xmlBlobGlobalSettings.SspPasswordReset
                Log.AddText("SspPasswordReset set to: " & globalSettings.SspPasswordReset, True, "LoadGlobalSettingsBasic")

                globalSettings.SspLogonTechnology = xmlBlobGlobalSettings.SspLogonTechnology
                Log.AddText("SspLogonTechnology set to: " & globalSettings.SspLogonTechnology, True, "LoadGlobalSettingsBasic")

                globalSettings.SspPasswordlessPush = xmlBlobGlobalSettings.SspPasswordlessPush
                Log.AddText("SspPasswordlessPush set to: " & globalSettings.SspPasswordlessPush, True, "LoadGlobalSettingsBasic")

                ' The two Wmp values sit beside the Ssp deviceless and logon-technology values
                ' above, but they are separate properties and are copied independently.
                globalSettings.WmpDevicelessMfa = xmlBlobGlobalSettings.WmpDevicelessMfa
                Log.AddText("WmpDevicelessMfa set to: " & globalSettings.WmpDevicelessMfa, True, "LoadGlobalSettingsBasic")

                globalSettings.WmpLogonTechnology = xmlBlobGlobalSettings.WmpLogonTechnology
                Log.AddText("WmpLogonTechnology set to: " & globalSettings.WmpLogonTechnology, True, "LoadGlobalSettingsBasic")

                globalSettings.AppLogoUrl = xmlBlobGlobalSettings.AppLogoUrl
                Log.AddText("AppLogoUrl set to: " & globalSettings.AppLogoUrl, True, "LoadGlobalSettingsBasic")

                globalSettings.AppLogoDescription = xmlBlobGlobalSettings.AppLogoDescription
                Log.AddText("AppLogoDescription set to: " & globalSettings.AppLogoDescription, True, "LoadGlobalSettingsBasic")

                globalSettings.AppUseBiometrics = xmlBlobGlobalSettings.AppUseBiometrics
                Log.AddText("AppUseBiometrics set to: " & globalSettings.AppUseBiometrics, True, "LoadGlobalSettingsBasic")

                globalSettings.AppOtpCopyPaste = xmlBlobGlobalSettings.AppOtpCopyPaste
                Log.AddText("AppOtpCopyPaste set to: " & globalSettings.AppOtpCopyPaste, True, "LoadGlobalSettingsBasic")

                globalSettings.AppTransactionValidation = xmlBlobGlobalSettings.AppTransactionValidation
                Log.AddText("AppTransactionValidation set to: " & globalSettings.AppTransactionValidation, True, "LoadGlobalSettingsBasic")

                ' The three certificate values go to the text log in full. By contrast,
                ' SecuredSymmetricKey further down is logged only as empty or hidden.
                globalSettings.FenrirexServerCertificate = xmlBlobGlobalSettings.FenrirexServerCertificate
                Log.AddText("FenrirexServerCertificate set to: " & globalSettings.FenrirexServerCertificate, True, "LoadGlobalSettingsBasic")

                globalSettings.FenrirexIdpSigningCertificate = xmlBlobGlobalSettings.FenrirexIdpSigningCertificate
                Log.AddText("FenrirexIdpSigningCertificate set to: " & globalSettings.FenrirexIdpSigningCertificate, True, "LoadGlobalSettingsBasic")

                globalSettings.FenrirexServerTrustedRootCertificate = xmlBlobGlobalSettings.FenrirexServerTrustedRootCertificate
                Log.AddText("FenrirexServerTrustedRootCertificate set to: " & globalSettings.FenrirexServerTrustedRootCertificate, True, "LoadGlobalSettingsBasic")

                ' The username attribute is kept both on this connection and on globalSettings.
                ' Both assignments must stay together so the two copies cannot drift apart.
                _adUsernameCustomAttribute = xmlBlobGlobalSettings.ADUsernameCustomAttribute
                ' The log line below reads the value from globalSettings, so it confirms only the
                ' settings-object copy. The connection field is not logged.
                globalSettings.ADUsernameCustomAttribute = xmlBlobGlobalSettings.ADUsernameCustomAttribute
                Log.AddText("ADUsernameCustomAttribute set to: " & globalSettings.ADUsernameCustomAttribute, True, "LoadGlobalSettingsBasic")

                globalSettings.ADEmailAddressCustomAttribute = xmlBlobGlobalSettings.ADEmailAddressCustomAttribute
                Log.AddText("ADEmailAddressCustomAttribute set to: " & globalSettings.ADEmailAddressCustomAttribute, True, "LoadGlobalSettingsBasic")

                ' The enforcement flag, period and last-run date are copied as three separate
                ' values. This method does not work out a next run from them.
                globalSettings.RandomiseAdPasswordEnforced = xmlBlobGlobalSettings.RandomiseAdPasswordEnforced
                Log.AddText("RandomiseAdPasswordEnforced set to: " & globalSettings.RandomiseAdPasswordEnforced.ToString, True, "LoadGlobalSettingsBasic")

                globalSettings.RandomiseAdPasswordPeriod = xmlBlobGlobalSettings.RandomiseAdPasswordPeriod
                Log.AddText("RandomiseAdPasswordPeriod set to: " & globalSettings.RandomiseAdPasswordPeriod, True, "LoadGlobalSettingsBasic")

                globalSettings.RandomiseAdPasswordLastRun = xmlBlobGlobalSettings.RandomiseAdPasswordLastRun
                ' ToLongDateString logs the date only, so the time of day of the last run does not
                ' appear in the log.
                Log.AddText("RandomiseAdPasswordLastRun set to: " & globalSettings.RandomiseAdPasswordLastRun.ToLongDateString, True, "LoadGlobalSettingsBasic")

                globalSettings.RequirePrivateMobile = xmlBlobGlobalSettings.RequirePrivateMobile
                Log.AddText("RequirePrivateMobile set to: " & globalSettings.RequirePrivateMobile.ToString, True, "LoadGlobalSettingsBasic")

                ' The seven group identifiers are copied from the blob as they come. This method
                ' does not look any of them up in the directory.
                globalSettings.GUIDAdministrators = xmlBlobGlobalSettings.GUIDAdministrators
                Log.AddText("GUIDAdministrators set to: " & globalSettings.GUIDAdministrators, True, "LoadGlobalSettingsBasic")

                globalSettings.GUIDOperators = xmlBlobGlobalSettings.GUIDOperators
                Log.AddText("GUIDOperators set to: " & globalSettings.GUIDOperators, True, "LoadGlobalSettingsBasic")

                globalSettings.GUIDServers = xmlBlobGlobalSettings.GUIDServers
                Log.AddText("GUIDServers set to: " & globalSettings.GUIDServers, True, "LoadGlobalSettingsBasic")

                globalSettings.GUIDPsmUsers = xmlBlobGlobalSettings.GUIDPsmUsers
                Log.AddText("GUIDPsmUsers set to: " & globalSettings.GUIDPsmUsers, True, "LoadGlobalSettingsBasic")

                globalSettings.GUIDRemediationAndAlertsExclusion = xmlBlobGlobalSettings.GUIDRemediationAndAlertsExclusion
                Log.AddText("GUIDRemediationAndAlertsExclusion set to: " & globalSettings.GUIDRemediationAndAlertsExclusion, True, "LoadGlobalSettingsBasic")

                globalSettings.GUIDRadius = xmlBlobGlobalSettings.GUIDRadius
                Log.AddText("GUIDRadius set to: " & globalSettings.GUIDRadius, True, "LoadGlobalSettingsBasic")

                globalSettings.GUIDADPassthrough = xmlBlobGlobalSettings.GUIDADPassthrough
                Log.AddText("GUIDADPassthrough set to: " & globalSettings.GUIDADPassthrough, True, "LoadGlobalSettingsBasic")

                ' The Radius values are logged with interpolated strings rather than
                ' concatenation, but the output keeps the same "name set to: value" pattern.
                globalSettings.RadiusRequireAccessChallenge = xmlBlobGlobalSettings.RadiusRequireAccessChallenge
                Log.AddText($"RadiusRequireAccessChallenge set to: {globalSettings.RadiusRequireAccessChallenge}", True, "LoadGlobalSettingsBasic")

                ' The whole TimeSpan is assigned in one step. Only the log line converts it.
                globalSettings.RadiusAccessChallengeTimout = xmlBlobGlobalSettings.RadiusAccessChallengeTimout
                ' The timeout is a TimeSpan and is logged in whole seconds. For example, 1 minute
                ' 30 seconds is logged as 90 seconds.
                Log.AddText($"RadiusAccessChallengeTimout set to: {globalSettings.RadiusAccessChallengeTimout.TotalSeconds} seconds", True, "LoadGlobalSettingsBasic")

                globalSettings.RadiusExtensionsEnabled = xmlBlobGlobalSettings.RadiusExtensionsEnabled
                Log.AddText($"RadiusExtensionsEnabled set to: {globalSettings.RadiusExtensionsEnabled}", True, "LoadGlobalSettingsBasic")

                globalSettings.RadiusPasswordExtensionEnabled = xmlBlobGlobalSettings.RadiusPasswordExtensionEnabled
                Log.AddText($"RadiusPasswordExtensionEnabled set to: {globalSettings.RadiusPasswordExtensionEnabled}", True, "LoadGlobalSettingsBasic")

                globalSettings.RadiusAccessChallengeReplyMessage = xmlBlobGlobalSettings.RadiusAccessChallengeReplyMessage
                Log.AddText($"RadiusAccessChallengeReplyMessage set to: {globalSettings.RadiusAccessChallengeReplyMessage}", True, "LoadGlobalSettingsBasic")

                globalSettings.RadiusDisableDeviceless = xmlBlobGlobalSettings.RadiusDisableDeviceless
                Log.AddText($"RadiusDisableDeviceless set to: {globalSettings.RadiusDisableDeviceless}", True, "LoadGlobalSettingsBasic")

                globalSettings.RadiusRequirePasswordBeforePush = xmlBlobGlobalSettings.RadiusRequirePasswordBeforePush
                Log.AddText($"RadiusRequirePasswordBeforePush set to: {globalSettings.RadiusRequirePasswordBeforePush}", True, "LoadGlobalSettingsBasic")

                globalSettings.RadiusEnablePushMfa = xmlBlobGlobalSettings.RadiusEnablePushMfa
                Log.AddText($"RadiusEnablePushMfa set to: {globalSettings.RadiusEnablePushMfa}", True, "LoadGlobalSettingsBasic")

                ' The two SMTP servers and their ports are copied as independent pairs. Nothing
                ' here checks that a port goes with its server or that the second server is set.
                globalSettings.SMTPServer1 = xmlBlobGlobalSettings.SMTPServer1
                Log.AddText("SMTPServer1 set to: " & globalSettings.SMTPServer1, True, "LoadGlobalSettingsBasic")

                globalSettings.SMTPPort1 = xmlBlobGlobalSettings.SMTPPort1
                Log.AddText("SMTPPort1 set to: " & globalSettings.SMTPPort1, True, "LoadGlobalSettingsBasic")

                globalSettings.SMTPServer2 = xmlBlobGlobalSettings.SMTPServer2
                Log.AddText("SMTPServer2 set to: " & globalSettings.SMTPServer2, True, "LoadGlobalSettingsBasic")

                globalSettings.SMTPPort2 = xmlBlobGlobalSettings.SMTPPort2
                Log.AddText("SMTPPort2 set to: " & globalSettings.SMTPPort2, True, "LoadGlobalSettingsBasic")

                ' A failure reading SMTPFromAddress is only written to the text log. Unlike the
                ' PinPhrase and PinPass reads, it does not set loadDefaults and writes no event
                ' log entry.
                Try
                    globalSettings.SMTPFromAddress = xmlBlobGlobalSettings.SMTPFromAddress
                    Log.AddText("SMTPFromAddress set to: " & globalSettings.SMTPFromAddress, True, "LoadGlobalSettingsBasic")
                Catch ex As Exception
                    ' When reading the value throws, the assignment does not happen, so
                    ' SMTPFromAddress is left unchanged by this load. The copy then continues with
                    ' SMTPEnableSSL.
                    Log.AddText($"Error: {ex}", True, "LoadGlobalSettingsBasic")
                End Try

                globalSettings.SMTPEnableSSL = xmlBlobGlobalSettings.SMTPEnableSSL
                Log.AddText("SMTPEnableSSL set to: " & globalSettings.SMTPEnableSSL.ToString, True, "LoadGlobalSettingsBasic")
                globalSettings.SMTPUseWindowsCredentials = xmlBlobGlobalSettings.SMTPUseWindowsCredentials
                Log.AddText("SMTPUseWindowsCredentials set to: " & globalSettings.SMTPUseWindowsCredentials.ToString, True, "LoadGlobalSettingsBasic")

                ' The send limit and default country code are copied without checks. The country
                ' code is logged exactly as returned.
                globalSettings.SMSSendLimit = xmlBlobGlobalSettings.SMSSendLimit
                Log.AddText("SMSSendLimit set to: " & globalSettings.SMSSendLimit, True, "LoadGlobalSettingsBasic")

                globalSettings.SMSDefaultCountryCode = xmlBlobGlobalSettings.SMSDefaultCountryCode
                Log.AddText("SMSDefaultCountryCode set to: " & globalSettings.SMSDefaultCountryCode, True, "LoadGlobalSettingsBasic")

                globalSettings.RealTimeTokenLifespan = xmlBlobGlobalSettings.RealTimeTokenLifespan
                Log.AddText("RealTimeTokenLifespan set to: " & globalSettings.RealTimeTokenLifespan, True, "LoadGlobalSettingsBasic")

                ' The schema version is set through its own method rather than a property. It is
                ' validated only after the full copy, at the check below.
                globalSettings.SetSchemaVersion(xmlBlobGlobalSettings.SchemaVersion)
                ' The logged value is read back after SetSchemaVersion, and it is the same value
                ' that the version test after this Try compares with 10.
                Log.AddText("SchemaVersion set to: " & globalSettings.SchemaVersion, True, "LoadGlobalSettingsBasic")

                globalSettings.SecuredSymmetricKey = xmlBlobGlobalSettings.SecuredSymmetricKey
                ' The key value itself is never written to the log; only whether it is empty.
                Log.AddText("SecuredSymmetricKey set to: " & If(String.IsNullOrEmpty(globalSettings.SecuredSymmetricKey), "(empty)", "(hidden)"), True, "LoadGlobalSettingsBasic")

                ' The tolerance level and period, and the override time and use limit below, are
                ' copied as pairs with no check made between the two members of each pair.
                globalSettings.ToleranceLevel = xmlBlobGlobalSettings.ToleranceLevel
                Log.AddText("ToleranceLevel set to: " & globalSettings.ToleranceLevel, True, "LoadGlobalSettingsBasic")

                globalSettings.TolerancePeriod = xmlBlobGlobalSettings.TolerancePeriod
                Log.AddText("TolerancePeriod set to: " & globalSettings.TolerancePeriod, True, "LoadGlobalSettingsBasic")

                globalSettings.AllowTemporaryAccessCode = xmlBlobGlobalSettings.AllowTemporaryAccessCode
                Log.AddText("AllowTemporaryAccessCode set to: " & globalSettings.AllowTemporaryAccessCode, True, "LoadGlobalSettingsBasic")

                globalSettings.MaxOverrideTime = xmlBlobGlobalSettings.MaxOverrideTime
                Log.AddText("MaxOverrideTime set to: " & globalSettings.MaxOverrideTime, True, "LoadGlobalSettingsBasic")

                globalSettings.MaxOverrideUses = xmlBlobGlobalSettings.MaxOverrideUses
                Log.AddText("MaxOverrideUses set to: " & globalSettings.MaxOverrideUses, True, "LoadGlobalSettingsBasic")

                globalSettings.PasswordVaultEnabled = xmlBlobGlobalSettings.PasswordVaultEnabled
                Log.AddText("PasswordVaultEnabled set to: " & globalSettings.PasswordVaultEnabled.ToString, True, "LoadGlobalSettingsBasic")

                ' The domain list is assigned in one statement, so globalSettings receives
                ' whatever value the blob object returns for it.
                globalSettings.EmailDomains = xmlBlobGlobalSettings.EmailDomains
                Log.AddText("EmailDomains set to: {0} entries", xmlBlobGlobalSettings.EmailDomains, True, "LoadGlobalSettingsBasic")

                globalSettings.CloudConnectionPoint = xmlBlobGlobalSettings.CloudConnectionPoint
                Log.AddText("CloudConnectionPoint set to: " & globalSettings.CloudConnectionPoint, True, "LoadGlobalSettingsBasic")

                ' The four account action settings are each logged through ToString, so the log
                ' shows their text form.
                globalSettings.AccountMfaDormantAction = xmlBlobGlobalSettings.AccountMfaDormantAction
                Log.AddText("AccountMfaDormantAction set to: " & globalSettings.AccountMfaDormantAction.ToString, True, "LoadGlobalSettingsBasic")

                globalSettings.AccountAdDormantAction = xmlBlobGlobalSettings.AccountAdDormantAction
                Log.AddText("AccountAdDormantAction set to: " & globalSettings.AccountAdDormantAction.ToString, True, "LoadGlobalSettingsBasic")

                globalSettings.AccountBreachedPasswordAction = xmlBlobGlobalSettings.AccountBreachedPasswordAction
                Log.AddText("AccountBreachedPasswordAction set to: " & globalSettings.AccountBreachedPasswordAction.ToString, True, "LoadGlobalSettingsBasic")

                globalSettings.AccountSharedPasswordAction = xmlBlobGlobalSettings.AccountSharedPasswordAction
                Log.AddText("AccountSharedPasswordAction set to: " & globalSettings.AccountSharedPasswordAction.ToString, True, "LoadGlobalSettingsBasic")

                ' The three day counts and the alert switches that follow are copied
                ' independently. No day count is checked against its matching switch.
                globalSettings.AlertAdPasswordExpiresDays = xmlBlobGlobalSettings.AlertAdPasswordExpiresDays
                Log.AddText("AlertAdPasswordExpiresDays set to: " & globalSettings.AlertAdPasswordExpiresDays, True, "LoadGlobalSettingsBasic")

                globalSettings.AlertDormantAdDays = xmlBlobGlobalSettings.AlertDormantAdDays
                Log.AddText("AlertDormantAdDays set to: " & globalSettings.AlertDormantAdDays, True, "LoadGlobalSettingsBasic")

                globalSettings.AlertDormantMfaDays = xmlBlobGlobalSettings.AlertDormantMfaDays
                Log.AddText("AlertDormantMfaDays set to: " & globalSettings.AlertDormantMfaDays, True, "LoadGlobalSettingsBasic")

                globalSettings.AlertAdPasswordExpires = xmlBlobGlobalSettings.AlertAdPasswordExpires
                Log.AddText("AlertAdPasswordExpires set to: " & globalSettings.AlertAdPasswordExpires.ToString, True, "LoadGlobalSettingsBasic")

                globalSettings.AlertAdDormant = xmlBlobGlobalSettings.AlertAdDormant
                Log.AddText("AlertAdDormant set to: " & globalSettings.AlertAdDormant.ToString, True, "LoadGlobalSettingsBasic")

                globalSettings.AlertMfaDormant = xmlBlobGlobalSettings.AlertMfaDormant
                Log.AddText("AlertMfaDormant set to: " & globalSettings.AlertMfaDormant.ToString, True, "LoadGlobalSettingsBasic")

                globalSettings.AlertMfaAccountLockedOut = xmlBlobGlobalSettings.AlertMfaAccountLockedOut
                Log.AddText("AlertMfaAccountLockedOut set to: " & globalSettings.AlertMfaAccountLockedOut.ToString, True, "LoadGlobalSettingsBasic")

                globalSettings.AlertMfaDeviceChangeOnAccount = xmlBlobGlobalSettings.AlertMfaDeviceChangeOnAccount
                Log.AddText("AlertMfaDeviceChangeOnAccount set to: " & globalSettings.AlertMfaDeviceChangeOnAccount.ToString, True, "LoadGlobalSettingsBasic")
                globalSettings.AlertLicenceEvents = xmlBlobGlobalSettings.AlertLicenceEvents
                Log.AddText("AlertLicenceEvents set to: " & globalSettings.AlertLicenceEvents.ToString, True, "LoadGlobalSettingsBasic")

                globalSettings.AlertBreachPassword = xmlBlobGlobalSettings.AlertBreachPassword
                Log.AddText("AlertBreachPassword set to: " & globalSettings.AlertBreachPassword.ToString, True, "LoadGlobalSettingsBasic")

                globalSettings.AlertSharedPassword = xmlBlobGlobalSettings.AlertSharedPassword
                Log.AddText("AlertSharedPassword set to: " & globalSettings.AlertSharedPassword.ToString, True, "LoadGlobalSettingsBasic")

                ' Like EmailDomains, the enabled-domains list is assigned in one statement.
                globalSettings.PsmEnabledDomains = xmlBlobGlobalSettings.PsmEnabledDomains
                Log.AddText("PsmEnabledDomains set to: {0} entries", xmlBlobGlobalSettings.PsmEnabledDomains, True, "LoadGlobalSettingsBasic")

                globalSettings.PsmScheduleStart = xmlBlobGlobalSettings.PsmScheduleStart
                ' As with the last-run date, only the date part of the schedule start is logged.
                Log.AddText("PsmScheduleStart set to: " & globalSettings.PsmScheduleStart.ToLongDateString, True, "LoadGlobalSettingsBasic")

                ' The schedule is copied as three parts: start, repeat cycle and recurrence.
                ' Nothing here combines them into a next run time.
                globalSettings.PsmScheduleRepeatCycle = xmlBlobGlobalSettings.PsmScheduleRepeatCycle
                Log.AddText("PsmScheduleRepeatCycle set to: " & globalSettings.PsmScheduleRepeatCycle.ToString, True, "LoadGlobalSettingsBasic")

                globalSettings.PsmScheduleRecur = xmlBlobGlobalSettings.PsmScheduleRecur
                Log.AddText("PsmScheduleRecur set to: " & globalSettings.PsmScheduleRecur, True, "LoadGlobalSettingsBasic")

                ' Both licence values are written to the text log in full, so the log holds the
                ' complete licence text whenever this branch runs.
                globalSettings.MfaLicenceXML = xmlBlobGlobalSettings.MfaLicenceXML
                Log.AddText("MfaLicenceXML set to: " & globalSettings.MfaLicenceXML, True, "LoadGlobalSettingsBasic")

                globalSettings.PsmLicenceXML = xmlBlobGlobalSettings.PsmLicenceXML
                Log.AddText("PsmLicenceXML set to: " & globalSettings.PsmLicenceXML, True, "LoadGlobalSettingsBasic")

                ' The matrix and MIP values are copied one by one. No min and max pair, such as
                ' PinGridMIPMinAge and PinGridMIPMaxAge, is compared here.
                globalSettings.PinGridMatrixMinNumberOfSquares = xmlBlobGlobalSettings.PinGridMatrixMinNumberOfSquares
                Log.AddText("PinGridMatrixMinNumberOfSquares set to: " & globalSettings.PinGridMatrixMinNumberOfSquares, True, "LoadGlobalSettingsBasic")

                globalSettings.PinGridMatrixTheme = xmlBlobGlobalSettings.PinGridMatrixTheme
                Log.AddText("PinGridMatrixTheme set to: " & globalSettings.PinGridMatrixTheme, True, "LoadGlobalSettingsBasic")

                globalSettings.PinGridMIPHistory = xmlBlobGlobalSettings.PinGridMIPHistory
                Log.AddText("PinGridMIPHistory set to: " & globalSettings.PinGridMIPHistory, True, "LoadGlobalSettingsBasic")

                globalSettings.PinGridMIPMaxAge = xmlBlobGlobalSettings.PinGridMIPMaxAge
                Log.AddText("PinGridMIPMaxAge set to: " & globalSettings.PinGridMIPMaxAge, True, "LoadGlobalSettingsBasic")

                globalSettings.PinGridMIPMinAge = xmlBlobGlobalSettings.PinGridMIPMinAge
                Log.AddText("PinGridMIPMinAge set to: " & globalSettings.PinGridMIPMinAge, True, "LoadGlobalSettingsBasic")

                globalSettings.PinGridMIPMinLength = xmlBlobGlobalSettings.PinGridMIPMinLength
                Log.AddText("PinGridMIPMinLength set to: " & globalSettings.PinGridMIPMinLength, True, "LoadGlobalSettingsBasic")

                globalSettings.PinGridMIPComplexity = xmlBlobGlobalSettings.PinGridMIPComplexity
                Log.AddText("PinGridMIPComplexity set to: " & globalSettings.PinGridMIPComplexity, True, "LoadGlobalSettingsBasic")

                globalSettings.PinGridMIPMaxAdjacencies = xmlBlobGlobalSettings.PinGridMIPMaxAdjacencies
                Log.AddText("PinGridMIPMaxAdjacencies set to: " & globalSettings.PinGridMIPMaxAdjacencies, True, "LoadGlobalSettingsBasic")

                globalSettings.PinGridMIPMaxCellUsageInstances = xmlBlobGlobalSettings.PinGridMIPMaxCellUsageInstances
                Log.AddText("PinGridMIPMaxCellUsageInstances set to: " & globalSettings.PinGridMIPMaxCellUsageInstances, True, "LoadGlobalSettingsBasic")

                globalSettings.PinGridHASHLevel = xmlBlobGlobalSettings.PinGridHASHLevel
                Log.AddText("PinGridHASHLevel set to: " & globalSettings.PinGridHASHLevel, True, "LoadGlobalSettingsBasic")

                ' A zero hash level is treated as unset and replaced with 4. For example, a blob
                ' that stores 0 loads as 4. The second log line records the replacement.
                If globalSettings.PinGridHASHLevel = 0 Then
                    ' Only an exact 0 is replaced. A blob value of 3 stays 3, and so does any
                    ' other non-zero value, a negative one included.
                    globalSettings.PinGridHASHLevel = 4
                    Log.AddText("PinGridHASHLevel set to: " & globalSettings.PinGridHASHLevel, True, "LoadGlobalSettingsBasic")
                End If

                globalSettings.PinGridMessagePrefix = xmlBlobGlobalSettings.PinGridMessagePrefix
                Log.AddText("PinGridMessagePrefix set to: " & globalSettings.PinGridMessagePrefix, True, "LoadGlobalSettingsBasic")

                globalSettings.PinGridMIPMinNumberOfQuadrants = xmlBlobGlobalSettings.PinGridMIPMinNumberOfQuadrants
                Log.AddText("PinGridMIPMinNumberOfQuadrants set to: " & globalSettings.PinGridMIPMinNumberOfQuadrants, True, "LoadGlobalSettingsBasic")

                globalSettings.PinGridMatrixFontSize = xmlBlobGlobalSettings.PinGridMatrixFontSize
                Log.AddText("PinGridMatrixFontSize set to: " & globalSettings.PinGridMatrixFontSize, True, "LoadGlobalSettingsBasic")

                ' The four quadrant colours are copied separately, and each is logged as the
                ' property returns it.
                globalSettings.PinGridMatrixColourQ1 = xmlBlobGlobalSettings.PinGridMatrixColourQ1
                Log.AddText("PinGridMatrixColourQ1 set to: " & globalSettings.PinGridMatrixColourQ1, True, "LoadGlobalSettingsBasic")

                globalSettings.PinGridMatrixColourQ2 = xmlBlobGlobalSettings.PinGridMatrixColourQ2
                Log.AddText("PinGridMatrixColourQ2 set to: " & globalSettings.PinGridMatrixColourQ2, True, "LoadGlobalSettingsBasic")

                globalSettings.PinGridMatrixColourQ3 = xmlBlobGlobalSettings.PinGridMatrixColourQ3
                Log.AddText("PinGridMatrixColourQ3 set to: " & globalSettings.PinGridMatrixColourQ3, True, "LoadGlobalSettingsBasic")

                globalSettings.PinGridMatrixColourQ4 = xmlBlobGlobalSettings.PinGridMatrixColourQ4
                Log.AddText("PinGridMatrixColourQ4 set to: " & globalSettings.PinGridMatrixColourQ4, True, "LoadGlobalSettingsBasic")

                globalSettings.PinGridMatrixBitmapSizeDPI = xmlBlobGlobalSettings.PinGridMatrixBitmapSizeDPI
                Log.AddText("PinGridMatrixBitmapSizeDPI set to: " & globalSettings.PinGridMatrixBitmapSizeDPI, True, "LoadGlobalSettingsBasic")

                globalSettings.PinGridMatrixHTMLEmail = xmlBlobGlobalSettings.PinGridMatrixHTMLEmail
                Log.AddText("PinGridMatrixHTMLEmail set to: " & globalSettings.PinGridMatrixHTMLEmail, True, "LoadGlobalSettingsBasic")

                ' The question list is assigned in one statement. Its entries are not counted
                ' against PinPhraseMinNumberOfQuestions, which is read next.
                globalSettings.PinPhraseQuestions = xmlBlobGlobalSettings.PinPhraseQuestions
                Log.AddText("PinPhraseQuestions set to: {0} entries", globalSettings.PinPhraseQuestions, True, "LoadGlobalSettingsBasic")

                ' PinPhraseMinNumberOfQuestions, PinPhraseMinAnswerLength, PinPassMinLength and
                ' PinPassPINMinLength are each read in their own Try. A failure logs a Warning
                ' (2828, 2829, 2830 or 2831), sets loadDefaults and moves on to the next field,
                ' instead of aborting the load.
                Try
                    globalSettings.PinPhraseMinNumberOfQuestions = xmlBlobGlobalSettings.PinPhraseMinNumberOfQuestions
                    Log.AddText($"PinPhraseMinNumberOfQuestions set to: {globalSettings.PinPhraseMinNumberOfQuestions}", True, "LoadGlobalSettingsBasic")
                Catch ex As Exception
                    Log.AddText($"Error: {ex}", True, "LoadGlobalSettingsBasic")
                    ' Setting the flag again on a later failure has no further effect. For
                    ' example, if both PinPhrase reads fail, two warnings (2828 and 2829) are
                    ' written, and defaults are still loaded just once.
                    loadDefaults = True
                    Log.AddText($"Load Defaults set to: {loadDefaults}", True, "LoadGlobalSettingsBasic")
                    ' This warning puts the full exception text, stack trace included, in the
                    ' event log, whereas event 3815 above carries only the message.
                    EventLog.WriteEntry(EventLogs.FenrirexAD, $"The value for PinPhraseMinNumberOfQuestions could not be loaded. Default global settings will be loaded.{vbCrLf}{ex}", EventLogEntryType.Warning, 2828)
                End Try

                Try
                    globalSettings.PinPhraseMinAnswerLength = xmlBlobGlobalSettings.PinPhraseMinAnswerLength
                    Log.AddText("PinPhraseMinAnswerLength set to: " & globalSettings.PinPhraseMinAnswerLength, True, "LoadGlobalSettingsBasic")
                Catch ex As Exception
                    Log.AddText($"Error: {ex}", True, "LoadGlobalSettingsBasic")
                    loadDefaults = True
                    Log.AddText($"Load Defaults set to: {loadDefaults}", True, "LoadGlobalSettingsBasic")
                    EventLog.WriteEntry(EventLogs.FenrirexAD, $"The value for PinPhraseMinAnswerLength could not be loaded. Default global settings will be loaded.{vbCrLf}{ex}", EventLogEntryType.Warning, 2829)
                End Try

                ' PinPhraseMessagePrefix sits between guarded reads but has no Try of its own. A
                ' failure here aborts the copy as event 3816, even though the reads on either side
                ' would only warn.
                globalSettings.PinPhraseMessagePrefix = xmlBlobGlobalSettings.PinPhraseMessagePrefix
                Log.AddText($"PinPhraseMessagePrefix set to: {globalSettings.PinPhraseMessagePrefix}", True, "LoadGlobalSettingsBasic")

                globalSettings.PinPhraseUseMultipleQuestionsPerLogin = xmlBlobGlobalSettings.PinPhraseUseMultipleQuestionsPerLogin
                Log.AddText($"PinPhraseUseMultipleQuestionsPerLogin set to: {globalSettings.PinPhraseUseMultipleQuestionsPerLogin}", True, "LoadGlobalSettingsBasic")

                globalSettings.PinPassMessagePrefix = xmlBlobGlobalSettings.PinPassMessagePrefix
                Log.AddText($"PinPassMessagePrefix set to: {globalSettings.PinPassMessagePrefix}", True, "LoadGlobalSettingsBasic")

                Try
                    globalSettings.PinPassMinLength = xmlBlobGlobalSettings.PinPassMinLength
                    Log.AddText($"PinPassMinLength set to: {globalSettings.PinPassMinLength}", True, "LoadGlobalSettingsBasic")
                Catch ex As Exception
                    Log.AddText($"Error: {ex}", True, "LoadGlobalSettingsBasic")
                    loadDefaults = True
                    Log.AddText($"Load Defaults set to: {loadDefaults}", True, "LoadGlobalSettingsBasic")
                    EventLog.WriteEntry(EventLogs.FenrirexAD, $"The value for PinPassMinLength could not be loaded. Default global settings will be loaded.{vbCrLf}{ex}", EventLogEntryType.Warning, 2830)
                End Try

                Try
                    globalSettings.PinPassPINMinLength = xmlBlobGlobalSettings.PinPassPINMinLength
                    Log.AddText($"PinPassPINMinLength set to: {globalSettings.PinPassPINMinLength}", True, "LoadGlobalSettingsBasic")
                Catch ex As Exception
                    Log.AddText($"Error: {ex}", True, "LoadGlobalSettingsBasic")
                    loadDefaults = True
                    Log.AddText($"Load Defaults set to: {loadDefaults}", True, "LoadGlobalSettingsBasic")
                    EventLog.WriteEntry(EventLogs.FenrirexAD, $"The value for PinPassPINMinLength could not be loaded. Default global settings will be loaded.{vbCrLf}{ex}", EventLogEntryType.Warning, 2831)
                End Try

                ' PinPassPINPosition and PinPassPINEnforced are unguarded, like the message
                ' prefixes, so a throw from either ends the copy.
                globalSettings.PinPassPINPosition = xmlBlobGlobalSettings.PinPassPINPosition
                Log.AddText($"PinPassPINPosition set to: {globalSettings.PinPassPINPosition}", True, "LoadGlobalSettingsBasic")

                globalSettings.PinPassPINEnforced = xmlBlobGlobalSettings.PinPassPINEnforced
                Log.AddText($"PinPassPINEnforced set to: {globalSettings.PinPassPINEnforced}", True, "LoadGlobalSettingsBasic")

                ' The four YubiKey values are copied independently. The PIN length and enforcement
                ' values are copied whatever YubiKeyOtpEnabled holds.
                globalSettings.YubiKeyOtpPinMinLength = xmlBlobGlobalSettings.YubiKeyOtpPinMinLength
                Log.AddText($"YubiKeyOtpPinMinLength set to: {globalSettings.YubiKeyOtpPinMinLength}", True, "LoadGlobalSettingsBasic")

                globalSettings.YubiKeyOtpPinEnforced = xmlBlobGlobalSettings.YubiKeyOtpPinEnforced
                Log.AddText($"YubiKeyOtpPinEnforced set to: {globalSettings.YubiKeyOtpPinEnforced}", True, "LoadGlobalSettingsBasic")

                globalSettings.YubiKeyOtpEnabled = xmlBlobGlobalSettings.YubiKeyOtpEnabled
                Log.AddText($"YubiKeyOtpEnabled set to: {globalSettings.YubiKeyOtpEnabled}", True, "LoadGlobalSettingsBasic")

                globalSettings.YubiKeyOtpOnlineEnabled = xmlBlobGlobalSettings.YubiKeyOtpOnlineEnabled
                Log.AddText($"YubiKeyOtpOnlineEnabled set to: {globalSettings.YubiKeyOtpOnlineEnabled}", True, "LoadGlobalSettingsBasic")

                ' The interpolation calls ToString on the settings object, so what this log line
                ' and the Fido one below show depends on how those types format themselves.
                globalSettings.IdentityServerSettings = xmlBlobGlobalSettings.IdentityServerSettings
                Log.AddText($"IdentityServerSettings set to: {globalSettings.IdentityServerSettings}", True, "LoadGlobalSettingsBasic")

                ' FidoSettings is the last field copied. Once it is assigned without error,
                ' control leaves the Try and goes on to the schema check.
                globalSettings.FidoSettings = xmlBlobGlobalSettings.FidoSettings
                Log.AddText($"FidoSettings set to: {globalSettings.FidoSettings}", True, "LoadGlobalSettingsBasic")
            Catch ex As Exception
                ' Unlike event 3815, this entry holds the full exception text rather than just the
                ' message.
                EventLog.WriteEntry(EventLogs.FenrirexAD, $"An error occurred loading basic Global Settings information.{vbCrLf}{ex}", EventLogEntryType.Error, 3816)
                Log.AddText($"Error: {ex}", True, "LoadGlobalSettingsBasic")
                Log.AddText("Throwing ApplicationException", True, "LoadGlobalSettingsBasic")
                ' This ApplicationException is built from the message only, with no inner
                ' exception, so a caller sees the original error only as text. The full detail is
                ' in event 3816 and the text log. Because the throw happens here, the schema check
                ' and the default loading below are both skipped.
                Throw New ApplicationException($"An error occurred loading Global Settings information.{vbCrLf}{ex.Message}")
            End Try

            ' This check sits outside the copy's Try so that its ApplicationException reaches the
            ' caller as it is, instead of being caught and re-wrapped as event 3816. By this point
            ' every field has already been copied into globalSettings, so a rejected directory
            ' still leaves the object filled in. Version 10 is the highest accepted; for example,
            ' 11 raises event 3802 and throws.
            If globalSettings.SchemaVersion > 10 Then
                ' The event is written before the throw, so error 3802 is recorded even if the
                ' caller later handles the exception. Both texts include the stored schema
                ' version, so the log shows which version was found.
                EventLog.WriteEntry(EventLogs.FenrirexAD, $"The MyID Directory could not be loaded as the existing directory (Version {globalSettings.SchemaVersion}) was created with a newer version of the product.{vbCrLf}Please upgrade the MyID Authentication Server software on this computer.", EventLogEntryType.Error, 3802)
                ' Of the exits that throw, this is the one that happens after the whole copy has
                ' run, so the caller gets an exception while globalSettings already holds the
                ' blob's values.
                Throw New ApplicationException($"The MyID Directory could Not be loaded as the existing directory (Version {globalSettings.SchemaVersion}) was created with a newer version of the product.{vbCrLf}Please upgrade the MyID Authentication Server software on this computer.")
            End If

            ' Defaults are applied only after the whole copy has run and the schema check has
            ' passed. A newer schema therefore throws without loading defaults, and an empty blob
            ' never reaches this point at all.
            If loadDefaults Then
                Log.AddText("Loading Default Settings", True, "LoadGlobalSettingsBasic")
                ' LoadDefaultSettings runs on the same object after the copy. Any values it writes
                ' replace those just read from the blob, and values it does not write keep what
                ' the copy put there.
                globalSettings.LoadDefaultSettings()
                Log.AddText("Default Settings Loaded", True, "LoadGlobalSettingsBasic")
            End If
        End If
    End Sub

End Class
