' Merges a caller's global settings into the XML that is already stored on the directory object
' for global settings, and writes the result back. The method first resolves the cached
' _globalsettingsDirectoryEntry, or refreshes it and replaces it if the refresh fails. It then
' reads the stored XML from the LDAP attribute through GetDataInAttributeTag and parses it into an
' XmlBlobGlobalSettings. It copies each property of globalSettings onto that blob. Only if the
' blob reports Modified does it write the full XML back through SetDataInAttribute and then call
' CommitChanges. The entry field is shared with other calls on this connection, and a successful
' commit clears _mustSaveGlobalSettings.
Imports System.DirectoryServices
Imports Fenrirex.Administration
Imports System.Linq
Imports System.IO
Imports System.Text.Json
Imports System.Security.AccessControl
Imports System.Security.Cryptography
Imports System.Text.Json.Serialization

Partial Public Class ActiveDirectoryConnection
 Inherits AbstractConnection

#Region " GlobalSettings Methods "

    ''' <summary>
    ''' Copies every basic setting from globalSettings onto the XML already stored in the directory
    ''' and writes it back only when the blob reports a change. Every failure reaches the caller:
    ''' failing to resolve the directory entry, an error while copying or writing the settings
    ''' (logged as event 3823, with nothing committed) and a failed commit. A Nothing
    ''' globalSettings fails on the copying path, at the first property read.
    ''' </summary>
    Public Overrides Sub SaveGlobalSettingsBasic(globalSettings As GlobalSettings)
        ' Opens a log section for this save. Every later log line passes the method name as its
        ' source, so one call can be followed as a block in the log.
        Log.AddHeader1("SaveGlobalSettingsBasic")

        ' Only the presence of the argument is logged here. A Nothing value is not rejected at
        ' this point and fails later, at the first property read.
        Log.AddText("Received Values globalSettings exists: " & (Not globalSettings Is Nothing).ToString, True, "SaveGlobalSettingsBasic")

        ' modified starts False and becomes True only after SetDataInAttribute has put new XML
        ' into the entry's property. The commit block near the end depends on it, so any path that
        ' leaves it False skips CommitChanges entirely.
        Dim modified As Boolean

        ' The attribute name is read once into a local. This way the read through
        ' GetDataInAttributeTag and the later write through SetDataInAttribute both address the
        ' same property of the same entry.
        Dim ldapAttribute As String = LdapAttributeName
        ' Holds the XML read from the attribute. It may be Nothing, and the length log below
        ' treats that as 0 characters.
        Dim dataInAttributeTag As String
        ' This block only makes sure a usable directory entry is in the field. Any failure inside
        ' it is logged as event 3813 and turned into an ApplicationException. That includes a
        ' failed lookup in either branch, so no attribute read or write is attempted without an
        ' entry.
        Try
            'Try to connect to the Directory Entry object
            If _globalsettingsDirectoryEntry Is Nothing Then
                ' This branch runs when no entry has been cached on this connection yet.
                Log.AddText("Global Settings Directory Entry is nothing", True, "SaveGlobalSettingsBasic")

                Log.AddText("Get Global Settings Directory Entry", True, "SaveGlobalSettingsBasic")
                ' The looked-up entry is stored in the field, so later saves on this connection
                ' take the refresh branch and reuse it instead of resolving it again.
                _globalsettingsDirectoryEntry = GetResourceDirectoryEntry(Resources.GlobalSettings)
            Else

                ' This inner Try lets a cached entry that can no longer be refreshed be swapped
                ' for a freshly resolved one, instead of failing the whole save.
                Try
                    Log.AddText("Refresh Global Settings Directory Entry cache", True, "SaveGlobalSettingsBasic")
                    ' RefreshCache reloads the entry's properties from the directory. The merge
                    ' below then starts from the value stored now, rather than from values loaded
                    ' on an earlier call.
                    _globalsettingsDirectoryEntry.RefreshCache()
                Catch ex As Exception
                    Log.AddText(String.Format("Error: {0}", ex), True, "SaveGlobalSettingsBasic")
                    ' The old path and the old object are captured before the field is reassigned.
                    ' The warning can then name both locations, and the stale object can still be
                    ' disposed after its replacement is in place.
                    Dim oldPath As String = _globalsettingsDirectoryEntry.Path
                    Dim oldEntry As DirectoryEntry = _globalsettingsDirectoryEntry
                    Log.AddText(String.Format("oldPath: {0}", oldPath), True, "SaveGlobalSettingsBasic")

                    Log.AddText("Get Global Settings Directory Entry", True, "SaveGlobalSettingsBasic")
                    ' If this lookup throws, the exception leaves the inner Catch and reaches the
                    ' outer one, giving event 3813. The field then still holds the old entry,
                    ' because the assignment never happened and the Dispose below was not reached.
                    _globalsettingsDirectoryEntry = GetResourceDirectoryEntry(Resources.GlobalSettings)
                    ' Disposal follows the reassignment, so on this path the field never refers to
                    ' a disposed object.
                    oldEntry.Dispose()
                    ' Event 2822 is only a warning, and the save continues with the replacement
                    ' entry. For example, if the refresh fails for an entry at path A and the new
                    ' lookup yields path B, the message reports A as no longer available and B as
                    ' the path now used.
                    EventLog.WriteEntry(EventLogs.FenrirexAD, _
                        String.Format("The Global Application settings location ({0}) is no longer available. A refreshed path ({1}) will be used.", oldPath, _globalsettingsDirectoryEntry.Path), _
                        EventLogEntryType.Warning, 2822)
                End Try
            End If

        Catch ex As Exception
            ' Event 3813 marks a failure to obtain the entry, or to replace it after a failed
            ' refresh. The event text carries only ex.Message, while the log line below records
            ' the full exception.
            EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("Unable to save Global Application settings.{0}{1}", vbCrLf, ex.Message), EventLogEntryType.Error, 3813)
            Log.AddText(String.Format("Error: {0}", ex), True, "SaveGlobalSettingsBasic")
            Log.AddText("Throwing ApplicationException", True, "SaveGlobalSettingsBasic")
            ' Whatever type the underlying failure had, the caller receives an
            ' ApplicationException that repeats its message text.
            Throw New ApplicationException(String.Format("Unable to save Global Application settings:{0}{1}", vbCrLf, ex.Message))
        End Try

        Log.AddText("Getting Global Settings data", True, "SaveGlobalSettingsBasic")
        ' GetDataInAttributeTag extracts the stored settings data from the attribute for the
        ' GlobalSettings data type. This call sits outside every Try block here, so a failure
        ' propagates to the caller unchanged, with no event log entry.
        dataInAttributeTag = GetDataInAttributeTag(_globalsettingsDirectoryEntry.Properties(ldapAttribute), LDAPdataType.GlobalSettings)
        ' Only the length is logged, not the XML itself. A Nothing result counts as 0 characters.
        Log.AddText(String.Format("XMLFenrirexGlobalSettings: {0} characters", If(dataInAttributeTag Is Nothing, 0, dataInAttributeTag.Length)), True, "SaveGlobalSettingsBasic")

        ' The blob is the merge target. It is parsed from the stored XML, overwritten property by
        ' property, and its Modified flag alone decides whether anything is written back.
        Dim xBlob As XmlBlobGlobalSettings

        'Save Global Settings basic information.
        Try

            ' If the stored XML cannot be parsed, the code falls back to an empty blob instead of
            ' aborting. Stored content that fails to parse is then replaced, when the blob reports
            ' a change, by the values copied below.
            Try
                Log.AddText("Create new XMLblob from existing data", True, "SaveGlobalSettingsBasic")
                xBlob = New XmlBlobGlobalSettings(dataInAttributeTag)

            Catch ex As Exception
                ' The full parse exception is kept in the log before the fallback, because it is
                ' not reported anywhere else.
                Log.AddText(String.Format("Error: {0}", ex), True, "SaveGlobalSettingsBasic")
                Log.AddText("Create new XMLblob from blank object", True, "SaveGlobalSettingsBasic")
                ' String.Empty is passed rather than Nothing. If this constructor also throws, the
                ' exception is not caught by the inner block and goes to the outer Catch, which
                ' logs event 3823.
                xBlob = New XmlBlobGlobalSettings(String.Empty)
            End Try

            ' Every assignment from here on is unconditional. Whether setting an equal value
            ' counts as a change is up to the blob's setters, and only the resulting Modified flag
            ' controls the write below.
            xBlob.LockoutDuration = globalSettings.LockoutDuration
            ' Each log line reads the value back from the blob, not from globalSettings. The log
            ' therefore shows what the blob holds after its setter ran.
            Log.AddText("XML LockoutDuration set to: " & xBlob.LockoutDuration, True, "SaveGlobalSettingsBasic")

            xBlob.LockoutThreshold = globalSettings.LockoutThreshold
            Log.AddText("XML LockoutThreshold set to: " & xBlob.LockoutThreshold, True, "SaveGlobalSettingsBasic")

            xBlob.LockoutReset = globalSettings.LockoutReset
            Log.AddText("XML LockoutReset set to: " & xBlob.LockoutReset, True, "SaveGlobalSettingsBasic")

            xBlob.SspAllowResetAdPassword = globalSettings.SspAllowResetAdPassword
            ' Boolean values are converted with ToString before concatenation. The other lines
            ' rely on & to convert numbers and strings, and a Nothing string becomes empty text in
            ' the log line.
            Log.AddText("XML SspAllowResetAdPassword set to: " & xBlob.SspAllowResetAdPassword.ToString, True, "SaveGlobalSettingsBasic")

            xBlob.SspAllowUnlockMasterAccount = globalSettings.SspAllowUnlockMasterAccount
            Log.AddText("XML SspAllowUnlockMasterAccount set to: " & xBlob.SspAllowUnlockMasterAccount.ToString, True, "SaveGlobalSettingsBasic")

            xBlob.SspUnlockMasterAccountOnPasswordReset = globalSettings.SspUnlockMasterAccountOnPasswordReset
            Log.AddText("XML SspUnlockMasterAccountOnPasswordReset set to: " & xBlob.SspUnlockMasterAccountOnPasswordReset.ToString, True, "SaveGlobalSettingsBasic")

            xBlob.SspAllowUpdateMobilePhoneNumber = globalSettings.SspAllowUpdateMobilePhoneNumber
            Log.AddText("XML SspAllowUpdateMobilePhoneNumber set to: " & xBlob.SspAllowUpdateMobilePhoneNumber.ToString, True, "SaveGlobalSettingsBasic")

            xBlob.SspAllowTokenDeviceChange = globalSettings.SspAllowTokenDeviceChange
            Log.AddText("XML SspAllowTokenDeviceChange set to: " & xBlob.SspAllowTokenDeviceChange.ToString, True, "SaveGlobalSettingsBasic")

            xBlob.SspUrl = globalSettings.SspUrl
            Log.AddText("XML SspUrl set to: " & xBlob.SspUrl, True, "SaveGlobalSettingsBasic")

            xBlob.SspDevicelessMfa = globalSettings.SspDevicelessMfa
            Log.AddText("XML SspDevicelessMfa set to: " & xBlob.SspDevicelessMfa, True, "SaveGlobalSettingsBasic")

            xBlob.SspPasswordReset = globalSettings.SspPasswordReset
            Log.AddText("XML SspPasswordReset set to: " & xBlob.SspPasswordReset, True, "SaveGlobalSettingsBasic")

            xBlob.SspLogonTechnology = globalSettings.SspLogonTechnology
            Log.AddText("XML SspLogonTechnology set to: " & xBlob.SspLogonTechnology, True, "SaveGlobalSettingsBasic")

            xBlob.SspPasswordlessPush = globalSettings.SspPasswordlessPush
            Log.AddText("XML SspPasswordlessPush set to: " & xBlob.SspPasswordlessPush, True, "SaveGlobalSettingsBasic")

      'WMP settings
            xBlob.WmpDevicelessMfa = globalSettings.WmpDevicelessMfa
            Log.AddText("XML WmpDevicelessMfa set to: " & xBlob.WmpDevicelessMfa, True, "SaveGlobalSettingsBasic")

            ' The WMP values are kept apart from the Ssp values with the same names in the blob,
            ' so each group is copied on its own.
            xBlob.WmpLogonTechnology = globalSettings.WmpLogonTechnology
            Log.AddText("XML WmpLogonTechnology set to: " & xBlob.WmpLogonTechnology, True, "SaveGlobalSettingsBasic")

            xBlob.AppLogoUrl = globalSettings.AppLogoUrl
            Log.AddText("XML AppLogoUrl set to: " & xBlob.AppLogoUrl, True, "SaveGlobalSettingsBasic")

            xBlob.AppLogoDescription = globalSettings.AppLogoDescription
            Log.AddText("XML AppLogoDescription set to: " & xBlob.AppLogoDescription, True, "SaveGlobalSettingsBasic")

            xBlob.AppUseBiometrics = globalSettings.AppUseBiometrics
            Log.AddText("XML AppUseBiometrics set to: " & xBlob.AppUseBiometrics, True, "SaveGlobalSettingsBasic")

            xBlob.AppOtpCopyPaste = globalSettings.AppOtpCopyPaste
            Log.AddText("XML AppOtcCopyPaste set to: " & xBlob.AppOtpCopyPaste, True, "SaveGlobalSettingsBasic")

            xBlob.AppTransactionValidation = globalSettings.AppTransactionValidation
            Log.AddText("XML AppTransactionValidation set to: " & xBlob.AppTransactionValidation, True, "SaveGlobalSettingsBasic")

            ' The certificate values are copied exactly as globalSettings holds them. Nothing here
            ' checks or loads them.
            xBlob.FenrirexServerCertificate = globalSettings.FenrirexServerCertificate
            Log.AddText("XML FenrirexServerCertificate set to: " & xBlob.FenrirexServerCertificate, True, "SaveGlobalSettingsBasic")

            xBlob.FenrirexIdpSigningCertificate = globalSettings.FenrirexIdpSigningCertificate
            Log.AddText("XML FenrirexIdpSigningCertificate set to: " & xBlob.FenrirexIdpSigningCertificate, True, "SaveGlobalSettingsBasic")

            xBlob.FenrirexServerTrustedRootCertificate = globalSettings.FenrirexServerTrustedRootCertificate
            Log.AddText("XML FenrirexServerTrustedRootCertificate set to: " & xBlob.FenrirexServerTrustedRootCertificate, True, "SaveGlobalSettingsBasic")

            ' The connection's own _adUsernameCustomAttribute is updated here, before the
            ' attribute write and the commit. It keeps the new value even if a later copy,
            ' SetDataInAttribute or CommitChanges fails.
            Me._adUsernameCustomAttribute = globalSettings.ADUsernameCustomAttribute
            xBlob.ADUsernameCustomAttribute = globalSettings.ADUsernameCustomAttribute
            Log.AddText("XML ADUsernameCustomAttribute set to: " & xBlob.ADUsernameCustomAttribute, True, "SaveGlobalSettingsBasic")

            xBlob.ADEmailAddressCustomAttribute = globalSettings.ADEmailAddressCustomAttribute
            Log.AddText("XML ADEmailAddressCustomAttribute set to: " & xBlob.ADEmailAddressCustomAttribute, True, "SaveGlobalSettingsBasic")

            xBlob.RandomiseAdPasswordEnforced = globalSettings.RandomiseAdPasswordEnforced
            Log.AddText("XML RandomiseAdPasswordEnforced set to: " & xBlob.RandomiseAdPasswordEnforced.ToString, True, "SaveGlobalSettingsBasic")

            xBlob.RandomiseAdPasswordPeriod = globalSettings.RandomiseAdPasswordPeriod
            Log.AddText("XML RandomiseAdPasswordPeriod set to: " & xBlob.RandomiseAdPasswordPeriod, True, "SaveGlobalSettingsBasic")

            xBlob.RandomiseAdPasswordLastRun = globalSettings.RandomiseAdPasswordLastRun
            ' ToLongDateString logs only the date part, so the time of day of the last run is
            ' missing from the log. The blob still receives the full value.
            Log.AddText("XML RandomiseAdPasswordLastRun set to: " & xBlob.RandomiseAdPasswordLastRun.ToLongDateString, True, "SaveGlobalSettingsBasic")

            xBlob.RequirePrivateMobile = globalSettings.RequirePrivateMobile
            Log.AddText("XML RequirePrivateMobile set to: " & xBlob.RequirePrivateMobile.ToString, True, "SaveGlobalSettingsBasic")

            ' The GUID values are copied as given. No format or existence check is made on them in
            ' this method.
            xBlob.GUIDAdministrators = globalSettings.GUIDAdministrators
            Log.AddText("XML GUIDAdministrators set to: " & xBlob.GUIDAdministrators, True, "SaveGlobalSettingsBasic")

            xBlob.GUIDOperators = globalSettings.GUIDOperators
            Log.AddText("XML GUIDOperators set to: " & xBlob.GUIDOperators, True, "SaveGlobalSettingsBasic")

            xBlob.GUIDServers = globalSettings.GUIDServers
            Log.AddText("XML GUIDServers set to: " & xBlob.GUIDServers, True, "SaveGlobalSettingsBasic")

            xBlob.GUIDPsmUsers = globalSettings.GUIDPsmUsers
            Log.AddText("XML GUIDPsmUsers set to: " & xBlob.GUIDPsmUsers, True, "SaveGlobalSettingsBasic")

            xBlob.GUIDRemediationAndAlertsExclusion = globalSettings.GUIDRemediationAndAlertsExclusion
            Log.AddText("XML GUIDRemediationAndAlertsExclusion set to: " & xBlob.GUIDRemediationAndAlertsExclusion, True, "SaveGlobalSettingsBasic")

            xBlob.GUIDRadius = globalSettings.GUIDRadius
            Log.AddText("XML GUIDRadius set to: " & xBlob.GUIDRadius, True, "SaveGlobalSettingsBasic")

            xBlob.GUIDADPassthrough = globalSettings.GUIDADPassthrough
            Log.AddText("XML GUIDADPassthrough set to: " & xBlob.GUIDADPassthrough, True, "SaveGlobalSettingsBasic")


      'RADIUS settings
            xBlob.RadiusRequireAccessChallenge = globalSettings.RadiusRequireAccessChallenge
            ' The RADIUS lines use String.Format instead of &, which also renders a Nothing value
            ' as empty text.
            Log.AddText(String.Format("XML RadiusRequireAccessChallenge set to: {0}", xBlob.RadiusRequireAccessChallenge), True, "SaveGlobalSettingsBasic")

            xBlob.RadiusAccessChallengeTimout = globalSettings.RadiusAccessChallengeTimout
            ' The timeout is logged as TotalSeconds. For example, a value of 1 minute 30 seconds
            ' appears as 90 seconds.
            Log.AddText(String.Format("XML RadiusAccessChallengeTimout set to: {0} seconds", xBlob.RadiusAccessChallengeTimout.TotalSeconds), True, "SaveGlobalSettingsBasic")

            xBlob.RadiusExtensionsEnabled = globalSettings.RadiusExtensionsEnabled
            Log.AddText(String.Format("XML RadiusExtensionsEnabled set to: {0}", xBlob.RadiusExtensionsEnabled), True, "SaveGlobalSettingsBasic")

            xBlob.RadiusPasswordExtensionEnabled = globalSettings.RadiusPasswordExtensionEnabled
            Log.AddText(String.Format("XML RadiusPasswordExtensionEnabled set to: {0}", xBlob.RadiusPasswordExtensionEnabled), True, "SaveGlobalSettingsBasic")

            xBlob.RadiusAccessChallengeReplyMessage = globalSettings.RadiusAccessChallengeReplyMessage
            Log.AddText(String.Format("XML RadiusAccessChallengeReplyMessage set to: {0}", xBlob.RadiusAccessChallengeReplyMessage), True, "SaveGlobalSettingsBasic")

            xBlob.RadiusDisableDeviceless = globalSettings.RadiusDisableDeviceless
            Log.AddText(String.Format("XML RadiusDisableDeviceless set to: {0}", xBlob.RadiusDisableDeviceless), True, "SaveGlobalSettingsBasic")

            xBlob.RadiusRequirePasswordBeforePush = globalSettings.RadiusRequirePasswordBeforePush
            Log.AddText(String.Format("XML RadiusRequirePasswordBeforePush set to: {0}", xBlob.RadiusRequirePasswordBeforePush), True, "SaveGlobalSettingsBasic")

            xBlob.RadiusEnablePushMfa = globalSettings.RadiusEnablePushMfa
            Log.AddText(String.Format("XML RadiusEnablePushMfa set to: {0}", xBlob.RadiusEnablePushMfa), True, "SaveGlobalSettingsBasic")


            ' The two SMTP server and port pairs are copied as four separate values. This method
            ' does not relate a port to its server.
            xBlob.SMTPServer1 = globalSettings.SMTPServer1
            Log.AddText("XML SMTPServer1 set to: " & xBlob.SMTPServer1, True, "SaveGlobalSettingsBasic")

            xBlob.SMTPPort1 = globalSettings.SMTPPort1
            Log.AddText("XML SMTPPort1 set to: " & xBlob.SMTPPort1, True, "SaveGlobalSettingsBasic")

            xBlob.SMTPServer2 = globalSettings.SMTPServer2
            Log.AddText("XML SMTPServer2 set to: " & xBlob.SMTPServer2, True, "SaveGlobalSettingsBasic")

            xBlob.SMTPPort2 = globalSettings.SMTPPort2
            Log.AddText("XML SMTPPort2 set to: " & xBlob.SMTPPort2, True, "SaveGlobalSettingsBasic")

            xBlob.SMTPFromAddress = globalSettings.SMTPFromAddress
            Log.AddText("XML SMTPFromAddress set to: " & xBlob.SMTPFromAddress, True, "SaveGlobalSettingsBasic")

            xBlob.SMTPEnableSSL = globalSettings.SMTPEnableSSL
            Log.AddText("XML SMTPEnableSSL set to: " & xBlob.SMTPEnableSSL.ToString, True, "SaveGlobalSettingsBasic")

            xBlob.SMTPUseWindowsCredentials = globalSettings.SMTPUseWindowsCredentials
            Log.AddText("XML SMTPUseWindowsCredentials set to: " & xBlob.SMTPUseWindowsCredentials.ToString, True, "SaveGlobalSettingsBasic")

            xBlob.SMSSendLimit = globalSettings.SMSSendLimit
            Log.AddText("XML SMSSendLimit set to: " & xBlob.SMSSendLimit, True, "SaveGlobalSettingsBasic")

            xBlob.SMSDefaultCountryCode = globalSettings.SMSDefaultCountryCode
            Log.AddText("XML SMSDefaultCountryCode set to: " & xBlob.SMSDefaultCountryCode, True, "SaveGlobalSettingsBasic")

            xBlob.RealTimeTokenLifespan = globalSettings.RealTimeTokenLifespan
            Log.AddText("XML RealTimeTokenLifespan set to: " & xBlob.RealTimeTokenLifespan, True, "SaveGlobalSettingsBasic")

            ' SchemaVersion is taken from the caller's object, not derived from the stored XML.
            ' The version written is whatever globalSettings carries.
            xBlob.SchemaVersion = globalSettings.SchemaVersion
            Log.AddText("XML SchemaVersion set to: " & xBlob.SchemaVersion, True, "SaveGlobalSettingsBasic")

            xBlob.SecuredSymmetricKey = globalSettings.SecuredSymmetricKey
            Log.AddText("XML SecuredSymmetricKey set to: " & xBlob.SecuredSymmetricKey, True, "SaveGlobalSettingsBasic")

            ' ToleranceLevel and TolerancePeriod are copied independently of each other.
            xBlob.ToleranceLevel = globalSettings.ToleranceLevel
            Log.AddText("XML ToleranceLevel set to: " & xBlob.ToleranceLevel, True, "SaveGlobalSettingsBasic")

            xBlob.TolerancePeriod = globalSettings.TolerancePeriod
            Log.AddText("XML TolerancePeriod set to: " & xBlob.TolerancePeriod, True, "SaveGlobalSettingsBasic")

            xBlob.AllowTemporaryAccessCode = globalSettings.AllowTemporaryAccessCode
            Log.AddText("XML AllowTemporaryAccessCode set to: " & xBlob.AllowTemporaryAccessCode, True, "SaveGlobalSettingsBasic")

            ' MaxOverrideTime and MaxOverrideUses are copied as given, with no comparison against
            ' AllowTemporaryAccessCode.
            xBlob.MaxOverrideTime = globalSettings.MaxOverrideTime
            Log.AddText("XML MaxOverrideTime set to: " & xBlob.MaxOverrideTime, True, "SaveGlobalSettingsBasic")

            xBlob.MaxOverrideUses = globalSettings.MaxOverrideUses
            Log.AddText("XML MaxOverrideUses set to: " & xBlob.MaxOverrideUses, True, "SaveGlobalSettingsBasic")

            xBlob.PasswordVaultEnabled = globalSettings.PasswordVaultEnabled
            Log.AddText("XML PasswordVaultEnabled set to: " & xBlob.PasswordVaultEnabled.ToString, True, "SaveGlobalSettingsBasic")
            xBlob.EmailDomains = globalSettings.EmailDomains
            Log.AddText("XML EmailDomains set to: {0} entries", xBlob.EmailDomains, True, "SaveGlobalSettingsBasic")
            xBlob.CloudConnectionPoint = globalSettings.CloudConnectionPoint
            Log.AddText("XML CloudConnectionPoint set to: " & xBlob.CloudConnectionPoint, True, "SaveGlobalSettingsBasic")

            'Alerts and Remediation
            xBlob.AccountMfaDormantAction = globalSettings.AccountMfaDormantAction
            Log.AddText("XML AccountMfaDormantAction set to: " & xBlob.AccountMfaDormantAction.ToString, True, "SaveGlobalSettingsBasic")
            xBlob.AccountAdDormantAction = globalSettings.AccountAdDormantAction
            Log.AddText("XML AccountAdDormantAction set to: " & xBlob.AccountAdDormantAction.ToString, True, "SaveGlobalSettingsBasic")
            xBlob.AccountBreachedPasswordAction = globalSettings.AccountBreachedPasswordAction
            Log.AddText("XML AccountBreachedPasswordAction set to: " & xBlob.AccountBreachedPasswordAction.ToString, True, "SaveGlobalSettingsBasic")
            xBlob.AccountSharedPasswordAction = globalSettings.AccountSharedPasswordAction
            Log.AddText("XML AccountSharedPasswordAction set to: " & xBlob.AccountSharedPasswordAction.ToString, True, "SaveGlobalSettingsBasic")
            ' The alert day counts and the Alert switches below are copied separately. A day count
            ' is stored even when its matching switch is off.
            xBlob.AlertAdPasswordExpiresDays = globalSettings.AlertAdPasswordExpiresDays
            Log.AddText("XML AlertAdPasswordExpiresDays set to: " & xBlob.AlertAdPasswordExpiresDays, True, "SaveGlobalSettingsBasic")
            xBlob.AlertDormantAdDays = globalSettings.AlertDormantAdDays
            Log.AddText("XML AlertDormantAdDays set to: " & xBlob.AlertDormantAdDays, True, "SaveGlobalSettingsBasic")
            xBlob.AlertDormantMfaDays = globalSettings.AlertDormantMfaDays
            Log.AddText("XML AlertDormantMfaDays set to: " & xBlob.AlertDormantMfaDays, True, "SaveGlobalSettingsBasic")
            xBlob.AlertAdPasswordExpires = globalSettings.AlertAdPasswordExpires
            Log.AddText("XML AlertAdPasswordExpires set to: " & xBlob.AlertAdPasswordExpires.ToString, True, "SaveGlobalSettingsBasic")
            xBlob.AlertAdDormant = globalSettings.AlertAdDormant
            Log.AddText("XML AlertAdDormant set to: " & xBlob.AlertAdDormant.ToString, True, "SaveGlobalSettingsBasic")
            xBlob.AlertMfaDormant = globalSettings.AlertMfaDormant
            Log.AddText("XML AlertMfaDormant set to: " & xBlob.AlertMfaDormant.ToString, True, "SaveGlobalSettingsBasic")
            xBlob.AlertMfaAccountLockedOut = globalSettings.AlertMfaAccountLockedOut
            Log.AddText("XML AlertMfaAccountLockedOut set to: " & xBlob.AlertMfaAccountLockedOut.ToString, True, "SaveGlobalSettingsBasic")
            xBlob.AlertMfaDeviceChangeOnAccount = globalSettings.AlertMfaDeviceChangeOnAccount
            Log.AddText("XML AlertMfaDeviceChangeOnAccount set to: " & xBlob.AlertMfaDeviceChangeOnAccount.ToString, True, "SaveGlobalSettingsBasic")
            xBlob.AlertLicenceEvents = globalSettings.AlertLicenceEvents
            Log.AddText("XML AlertLicenceEvents set to: " & xBlob.AlertLicenceEvents.ToString, True, "SaveGlobalSettingsBasic")
            xBlob.AlertBreachPassword = globalSettings.AlertBreachPassword
            Log.AddText("XML AlertBreachPassword set to: " & xBlob.AlertBreachPassword.ToString, True, "SaveGlobalSettingsBasic")
            xBlob.AlertSharedPassword = globalSettings.AlertSharedPassword
            Log.AddText("XML AlertSharedPassword set to: " & xBlob.AlertSharedPassword.ToString, True, "SaveGlobalSettingsBasic")

            'PSM options
            xBlob.PsmEnabledDomains = globalSettings.PsmEnabledDomains
            Log.AddText("XML PsmEnabledDomains set to: {0} entries", xBlob.PsmEnabledDomains, True, "SaveGlobalSettingsBasic")
            xBlob.PsmScheduleStart = globalSettings.PsmScheduleStart
            ' As with RandomiseAdPasswordLastRun, only the date part of the schedule start appears
            ' in the log.
            Log.AddText("XML PsmScheduleStart set to: " & xBlob.PsmScheduleStart.ToLongDateString, True, "SaveGlobalSettingsBasic")
            xBlob.PsmScheduleRepeatCycle = globalSettings.PsmScheduleRepeatCycle
            Log.AddText("XML PsmScheduleRepeatCycle set to: " & xBlob.PsmScheduleRepeatCycle.ToString, True, "SaveGlobalSettingsBasic")
            xBlob.PsmScheduleRecur = globalSettings.PsmScheduleRecur
            Log.AddText("XML PsmScheduleRecur set to: " & xBlob.PsmScheduleRecur, True, "SaveGlobalSettingsBasic")
            xBlob.MfaLicenceXML = globalSettings.MfaLicenceXML
            Log.AddText("XML MfaLicenceXML set to: " & xBlob.MfaLicenceXML, True, "SaveGlobalSettingsBasic")
            xBlob.PsmLicenceXML = globalSettings.PsmLicenceXML
            Log.AddText("XML PsmLicenceXML set to: " & xBlob.PsmLicenceXML, True, "SaveGlobalSettingsBasic")

            'PIN settings
            xBlob.PinGridMatrixMinNumberOfSquares = globalSettings.PinGridMatrixMinNumberOfSquares
            ' The PIN grid limits are copied independently. Paired values, such as
            ' PinGridMIPMinAge and PinGridMIPMaxAge, are not compared with each other here.
            Log.AddText("XML PinGridMatrixMinNumberOfSquares set to: " & xBlob.PinGridMatrixMinNumberOfSquares, True, "SaveGlobalSettingsBasic")
            xBlob.PinGridMatrixTheme = globalSettings.PinGridMatrixTheme
            Log.AddText("XML PinGridMatrixTheme set to: " & xBlob.PinGridMatrixTheme, True, "SaveGlobalSettingsBasic")
            xBlob.PinGridMIPHistory = globalSettings.PinGridMIPHistory
            Log.AddText("XML PinGridMIPHistory set to: " & xBlob.PinGridMIPHistory, True, "SaveGlobalSettingsBasic")
            xBlob.PinGridMIPMaxAge = globalSettings.PinGridMIPMaxAge
            Log.AddText("XML PinGridMIPMaxAge set to: " & xBlob.PinGridMIPMaxAge, True, "SaveGlobalSettingsBasic")
            xBlob.PinGridMIPMinAge = globalSettings.PinGridMIPMinAge
            Log.AddText("XML PinGridMIPMinAge set to: " & xBlob.PinGridMIPMinAge, True, "SaveGlobalSettingsBasic")
            xBlob.PinGridMIPMinLength = globalSettings.PinGridMIPMinLength
            Log.AddText("XML PinGridMIPMinLength set to: " & xBlob.PinGridMIPMinLength, True, "SaveGlobalSettingsBasic")
            xBlob.PinGridMIPComplexity = globalSettings.PinGridMIPComplexity
            Log.AddText("XML PinGridMIPComplexity set to: " & xBlob.PinGridMIPComplexity, True, "SaveGlobalSettingsBasic")
            xBlob.PinGridMIPMaxAdjacencies = globalSettings.PinGridMIPMaxAdjacencies
            Log.AddText("XML PinGridMIPMaxAdjacencies set to: " & xBlob.PinGridMIPMaxAdjacencies, True, "SaveGlobalSettingsBasic")
            xBlob.PinGridMIPMaxCellUsageInstances = globalSettings.PinGridMIPMaxCellUsageInstances
            Log.AddText("XML PinGridMIPMaxCellUsageInstances set to: " & xBlob.PinGridMIPMaxCellUsageInstances, True, "SaveGlobalSettingsBasic")
            xBlob.PinGridHASHLevel = globalSettings.PinGridHASHLevel
            Log.AddText("XML PinGridHASHLevel set to: " & xBlob.PinGridHASHLevel, True, "SaveGlobalSettingsBasic")
            xBlob.PinGridMessagePrefix = globalSettings.PinGridMessagePrefix
            Log.AddText("XML PinGridMessagePrefix set to: " & xBlob.PinGridMessagePrefix, True, "SaveGlobalSettingsBasic")
            xBlob.PinGridMIPMinNumberOfQuadrants = globalSettings.PinGridMIPMinNumberOfQuadrants
            Log.AddText("XML PinGridMIPMinNumberOfQuadrants set to: " & xBlob.PinGridMIPMinNumberOfQuadrants, True, "SaveGlobalSettingsBasic")
            xBlob.PinGridMatrixFontSize = globalSettings.PinGridMatrixFontSize
            Log.AddText("XML PinGridMatrixFontSize set to: " & xBlob.PinGridMatrixFontSize, True, "SaveGlobalSettingsBasic")
            xBlob.PinGridMatrixColourQ1 = globalSettings.PinGridMatrixColourQ1
            Log.AddText("XML PinGridMatrixColourQ1 set to: " & xBlob.PinGridMatrixColourQ1, True, "SaveGlobalSettingsBasic")
            xBlob.PinGridMatrixColourQ2 = globalSettings.PinGridMatrixColourQ2
            Log.AddText("XML PinGridMatrixColourQ2 set to: " & xBlob.PinGridMatrixColourQ2, True, "SaveGlobalSettingsBasic")
            xBlob.PinGridMatrixColourQ3 = globalSettings.PinGridMatrixColourQ3
            Log.AddText("XML PinGridMatrixColourQ3 set to: " & xBlob.PinGridMatrixColourQ3, True, "SaveGlobalSettingsBasic")
            xBlob.PinGridMatrixColourQ4 = globalSettings.PinGridMatrixColourQ4
            Log.AddText("XML PinGridMatrixColourQ4 set to: " & xBlob.PinGridMatrixColourQ4, True, "SaveGlobalSettingsBasic")
            xBlob.PinGridMatrixBitmapSizeDPI = globalSettings.PinGridMatrixBitmapSizeDPI
            Log.AddText("XML PinGridMatrixBitmapSizeDPIH set to: " & xBlob.PinGridMatrixBitmapSizeDPI, True, "SaveGlobalSettingsBasic")
            xBlob.PinGridMatrixHTMLEmail = globalSettings.PinGridMatrixHTMLEmail
            Log.AddText("XML PinGridMatrixHTMLEmail set to: " & xBlob.PinGridMatrixHTMLEmail, True, "SaveGlobalSettingsBasic")

            ' The phrase settings are copied as a group, including the question list, which is
            ' assigned as one value.
            xBlob.PinPhraseMinNumberOfQuestions = globalSettings.PinPhraseMinNumberOfQuestions
            Log.AddText("XML PinPhraseMinNumberOfQuestions set to: " & xBlob.PinPhraseMinNumberOfQuestions, True, "SaveGlobalSettingsBasic")
            xBlob.PinPhraseMinAnswerLength = globalSettings.PinPhraseMinAnswerLength
            Log.AddText("XML PinPhraseMinAnswerLength set to: " & xBlob.PinPhraseMinAnswerLength, True, "SaveGlobalSettingsBasic")
            xBlob.PinPhraseQuestions = globalSettings.PinPhraseQuestions
            Log.AddText("XML PinPhraseQuestions set to: {0} entries", xBlob.PinPhraseQuestions, True, "SaveGlobalSettingsBasic")
            xBlob.PinPhraseMessagePrefix = globalSettings.PinPhraseMessagePrefix
            Log.AddText("XML PinPhraseMessagePrefix set to: " & xBlob.PinPhraseMessagePrefix, True, "SaveGlobalSettingsBasic")
            xBlob.PinPhraseUseMultipleQuestionsPerLogin = globalSettings.PinPhraseUseMultipleQuestionsPerLogin
            Log.AddText("XML PinPhraseUseMultipleQuestionsPerLogin set to: " & xBlob.PinPhraseUseMultipleQuestionsPerLogin.ToString, True, "SaveGlobalSettingsBasic")

            xBlob.PinPassMessagePrefix = globalSettings.PinPassMessagePrefix
            Log.AddText("XML PinPassMessagePrefix set to: " & xBlob.PinPassMessagePrefix, True, "SaveGlobalSettingsBasic")
            ' PinPassMinLength and PinPassPINMinLength are two separate values, and both are
            ' stored as given.
            xBlob.PinPassMinLength = globalSettings.PinPassMinLength
            Log.AddText("XML PinPassMinLength set to: " & xBlob.PinPassMinLength, True, "SaveGlobalSettingsBasic")
            xBlob.PinPassPINMinLength = globalSettings.PinPassPINMinLength
            Log.AddText("XML PinPassPINMinLength set to: " & xBlob.PinPassPINMinLength, True, "SaveGlobalSettingsBasic")
            xBlob.PinPassPINPosition = globalSettings.PinPassPINPosition
            Log.AddText("XML PinPassPINPosition set to: " & xBlob.PinPassPINPosition, True, "SaveGlobalSettingsBasic")
            xBlob.PinPassPINEnforced = globalSettings.PinPassPINEnforced
            Log.AddText("XML PinPassPINEnforced set to: " & xBlob.PinPassPINEnforced.ToString, True, "SaveGlobalSettingsBasic")

            ' The YubiKey PIN length and its enforced flag are copied whether or not
            ' YubiKeyOtpEnabled is set. Nothing here ties them together.
            xBlob.YubiKeyOtpPinMinLength = globalSettings.YubiKeyOtpPinMinLength
            Log.AddText("XML YubiKeyOtpPinMinLength set to: " & xBlob.YubiKeyOtpPinMinLength, True, "SaveGlobalSettingsBasic")
            xBlob.YubiKeyOtpPinEnforced = globalSettings.YubiKeyOtpPinEnforced
            Log.AddText("XML YubiKeyOtpPinEnforced set to: " & xBlob.YubiKeyOtpPinEnforced.ToString, True, "SaveGlobalSettingsBasic")
            xBlob.YubiKeyOtpEnabled = globalSettings.YubiKeyOtpEnabled
            Log.AddText("XML YubiKeyOtpEnabled set to: " & xBlob.YubiKeyOtpEnabled.ToString, True, "SaveGlobalSettingsBasic")
            xBlob.YubiKeyOtpOnlineEnabled = globalSettings.YubiKeyOtpOnlineEnabled
            Log.AddText("XML YubiKeyOtpOnlineEnabled set to: " & xBlob.YubiKeyOtpOnlineEnabled.ToString, True, "SaveGlobalSettingsBasic")

            ' IdentityServerSettings and FidoSettings are assigned without a log line. Whether
            ' this assignment marks the blob as changed depends on the blob's setters.
            xBlob.IdentityServerSettings = globalSettings.IdentityServerSettings

            xBlob.FidoSettings = globalSettings.FidoSettings

            Log.AddText("Modified: " & modified.ToString, True, "SaveGlobalSettingsBasic")
            ' If nothing changed, the attribute is left untouched and modified stays False. The
            ' commit block below is then skipped, and _mustSaveGlobalSettings keeps whatever value
            ' it had before the call.
            If xBlob.Modified Then
                Log.AddText("Calling UpdateDataInAttribute", True, "SaveGlobalSettingsBasic")
                ' GetXMLdata produces the whole merged document, so the attribute is replaced
                ' rather than patched. The new value sits only in the entry's property cache until
                ' CommitChanges runs.
                SetDataInAttribute(_globalsettingsDirectoryEntry.Properties(ldapAttribute), xBlob.GetXMLdata(), LDAPdataType.GlobalSettings)
                ' This is set only after SetDataInAttribute returns. If that call throws, control
                ' goes to the outer Catch and no commit is attempted.
                modified = True
                Log.AddText(String.Format("Modified set to: {0}", modified), True, "SaveGlobalSettingsBasic")
            End If

        Catch ex As Exception
            ' Event 3823 covers a failed fallback construction, any property copy (including the
            ' first read on a Nothing globalSettings) and the attribute write. At this point
            ' nothing has been committed to the directory.
            EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("Unable to save Global Settings basic information.{0}{1}", vbCrLf, ex.Message), EventLogEntryType.Error, 3823)
            Log.AddText("Unable to save Global Settings information.", True, "SaveGlobalSettingsBasic")

            Log.AddText(String.Format("Error: {0}", ex), True, "SaveGlobalSettingsBasic")
            ' A plain Throw passes on the original exception. Unlike the entry-resolution failure
            ' above, the caller gets its original type rather than an ApplicationException.
            Throw
        End Try

        ' This point is reached only when the copy block completed without throwing.
        Log.AddText("Modified: " & modified.ToString, True, "SaveGlobalSettingsBasic")
        ' CommitChanges is called only when the attribute was rewritten. An unchanged blob skips
        ' the directory round trip.
        If modified Then
            Try
                Log.AddText("Committing changes", True, "SaveGlobalSettingsBasic")
                ' CommitChanges sends the cached property change to the directory. Only from this
                ' point is the new XML stored for other readers of the object.
                _globalsettingsDirectoryEntry.CommitChanges()
                Log.AddText("Changes committied", True, "SaveGlobalSettingsBasic")

                ' Event 1802 and the clearing of _mustSaveGlobalSettings below both happen only
                ' after CommitChanges has returned. An unchanged blob or a failed commit leaves
                ' that flag as it was.
                EventLog.WriteEntry(EventLogs.FenrirexAD, "The Global Application Settings basic information has been successfully saved.", EventLogEntryType.Information, 1802)

                'Reset this flag as we have just saved the Global Settings
                Me._mustSaveGlobalSettings = False
                Log.AddText(String.Format("_mustSaveGlobalSettings set to: {0}", _mustSaveGlobalSettings), True, "SaveGlobalSettingsBasic")

            Catch ex As Exception
                ' A commit failure is logged as event 3814 and then rethrown, so the caller sees
                ' this one too. The locally cached attribute value still holds the unsaved XML.
                EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("An error occurred saving Global Settings basic information.{0}{1}", vbCrLf, ex.Message), EventLogEntryType.Error, 3814)
                ' The full exception goes to the log, while the event entry above keeps only its
                ' message.
                Log.AddText(String.Format("Error: {0}", ex), True, "SaveGlobalSettingsBasic")
                Log.AddText("Throwing existing exception", True, "SaveGlobalSettingsBasic")
                Throw ex
            End Try
        End If

    End Sub

#End Region 'End Of GlobalSettings Methods

End Class
