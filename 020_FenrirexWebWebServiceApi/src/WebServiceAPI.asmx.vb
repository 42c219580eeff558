Imports System.Web.Services
Imports Fenrirex.Common
Imports Fenrirex.PasswordSecurity
Imports Fenrirex.Core
Imports System.Security.Permissions
Imports System.Security.Principal
Imports System.Net.Mail
Imports System.DirectoryServices.AccountManagement
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Web

Partial Public Class WSAPI
    Inherits System.Web.Services.WebService

#Region "WebServiceHelper Methods"

    ''' <summary>
    ''' Builds one multi-line record from the exception message, the API name, the caller's
    ''' identity, the client IP and the stack trace. It writes that record to the file log and to
    ''' the event log, then passes status 500 and only ex.Message to ReturnHTTPStatusCode. The stack
    ''' trace therefore stays in the logs and is not sent to the client. It reads
    ''' HttpContext.Current.Request, so it can only run inside a live request.
    ''' </summary>
    Private Shared Sub ReturnHTTPStatusCode500(ByVal apiCall As String, ByVal ex As Exception)
        Dim idName As String = GetCurrentIdentityName()
        If String.IsNullOrEmpty(idName) Then
            ' The placeholder keeps the Identity line from being blank when the caller is
            ' unauthenticated or the name is empty.
            idName = "{Anonymous}"
        End If
        Dim logString As String = "HTTP 500 Internal Server Error - " & ex.Message & vbNewLine & _
                                  "API: " & apiCall & vbNewLine & _
                                  "Identity: " & idName & vbNewLine & _
                                  "IP address: " & HttpContext.Current.Request.UserHostAddress & vbNewLine & _
                                  "StackTrace: " & ex.StackTrace
        ' Both log writes happen before the status call, so the full record, stack trace included,
        ' exists whatever ReturnHTTPStatusCode does with the response afterwards.
        _log.AddText(logString, True)
        ' Written as an Error entry with its own fixed event ID, separate from the Warning ID used
        ' by the 403 helper, so the two outcomes can be filtered apart in the event log.
        EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, logString, EventLogEntryType.Error, 4108)
        ReturnHTTPStatusCode(500, ex.Message)
    End Sub

    ''' <summary>
    ''' Follows the same pattern as the 500 helper but has no exception. It logs the API name,
    ''' identity and client IP, records a Warning rather than an Error, and sends status 403.
    ''' </summary>
    Private Shared Sub ReturnHTTPStatusCode403(ByVal apiCall As String)
        Dim idName As String = GetCurrentIdentityName()
        If String.IsNullOrEmpty(idName) Then
            idName = "{Anonymous}"
        End If
        Dim logString As String = "HTTP 403 Forbidden - The identity does not have the rights required to perform the requested operation." & vbNewLine & _
                                  "API: " & apiCall & vbNewLine & _
                                  "Identity: " & idName & vbNewLine & _
                                  "IP address: " & HttpContext.Current.Request.UserHostAddress
        _log.AddText(logString, True)
        EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, logString, EventLogEntryType.Warning, 2675)
        ' By this point idName is either the real name or "{Anonymous}", so the client message
        ' always names an identity.
        ReturnHTTPStatusCode(403, "The identity " & idName & " does not have the rights required to perform the requested operation.")
    End Sub

#End Region

#Region "Settings"


#Region "Get Settings"

    ''' <summary>
    ''' Looks up one global setting by name and returns it as a string. Names match
    ''' case-insensitively, e.g. "smtpport1" matches "SMTPPort1". Only SMTPUsername and DirectoryID
    ''' require an authenticated admin; every other name can be read by any caller, including
    ''' anonymous ones. A denied request returns Nothing after setting the HTTP status. A failed
    ''' lookup throws an ApplicationException.
    ''' </summary>
    Private Function GetSingleSettingsProperty(ByVal name As String) As String
        _log.AddHeader2("GetSingleSettingsProperty")
        ' The 18 spaces pad the label so the value lines up with the other columns in the log
        ' file.
        _log.AddText("Received Values" & New String(" "c, 18) & "name: " & name, True)

        '---------------------------------------------------------------------------
        'Authenticate the user; Admin rights are required only for sensitive properties
        Dim idName As String = GetCurrentIdentityName()
        ' This is logged before the "{Anonymous}" substitution below, so an anonymous caller shows
        ' here as an empty idName.
        _log.AddText(String.Format("idName: {0}", idName), True)
        ' Both sides are upper-cased, so any casing of the two restricted names reaches the check.
        ' Every other property skips this block entirely.
        If name.ToUpper = "SMTPUsername".ToUpper OrElse name.ToUpper = "DirectoryID".ToUpper Then
            ' The authentication test comes first, so an anonymous caller gets 401 and only an
            ' authenticated caller without admin rights gets 403. Both paths return Nothing rather
            ' than throwing, and they sit outside the Try, so the catch-block logging never sees
            ' them.
            If HttpContext.Current.User.Identity.IsAuthenticated = False Then
                ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
                Return Nothing
            End If
            ' AdminRights is consulted only once the identity is known to be authenticated, so the
            ' 403 record always carries a real identity name.
            If AdminRights(False) = False Then
                ReturnHTTPStatusCode403("GetSingleSettingsProperty")
                Return Nothing
            End If
        End If

        '---------------------------------------------------------------------------
        Dim result As String = String.Empty
        ' The substitution happens after authorisation, so the event-log entries and the error
        ' messages below read "{Anonymous}" instead of an empty name.
        If String.IsNullOrEmpty(idName) Then
            idName = "{Anonymous}"
        End If
        ' Everything from loading settings to the lookup runs inside this Try. Any failure,
        ' including the ArgumentException for an unknown name, is logged and then rethrown as an
        ' ApplicationException.
        Try
            '---------------------------------------------------------------------------
            'Load the current settings
            Dim settingsCurrent As GlobalSettings = Singleton.Instance().GetGlobalSettings()

            '---------------------------------------------------------------------------
            'Get the requested property value and stringify it for return
            Select Case name.ToUpper
                ' Each Case compares name.ToUpper with an upper-cased literal, so "schemaversion"
                ' becomes "SCHEMAVERSION" and matches here. Values go through ToString, so Boolean
                ' settings come back as "True" or "False".
                Case "SchemaVersion".ToUpper : result = settingsCurrent.SchemaVersion.ToString
                Case "ToleranceLevel".ToUpper : result = settingsCurrent.ToleranceLevel.ToString
                Case "TolerancePeriod".ToUpper : result = settingsCurrent.TolerancePeriod.ToString
                Case "LockoutDuration".ToUpper : result = settingsCurrent.LockoutDuration.ToString
                Case "LockoutThreshold".ToUpper : result = settingsCurrent.LockoutThreshold.ToString
                Case "LockoutReset".ToUpper : result = settingsCurrent.LockoutReset.ToString

                ' Flag settings like this one are returned through ToString, so the caller parses
                ' "True"/"False" text rather than receiving a typed value.
                Case "SspAllowResetAdPassword".ToUpper : result = settingsCurrent.SspAllowResetAdPassword.ToString
                Case "SspUnlockMasterAccountOnPasswordReset".ToUpper : result = settingsCurrent.SspUnlockMasterAccountOnPasswordReset.ToString
                Case "SspAllowUpdateMobilePhoneNumber".ToUpper : result = settingsCurrent.SspAllowUpdateMobilePhoneNumber.ToString
                Case "SspAllowTokenDeviceChange".ToUpper : result = settingsCurrent.SspAllowTokenDeviceChange.ToString
                ' String settings such as this one are returned as stored, without conversion.
                Case "SspUrl".ToUpper : result = settingsCurrent.SspUrl
                Case "SspDevicelessMfa".ToUpper : result = settingsCurrent.SspDevicelessMfa.ToString
                ' CInt converts the setting to its integer form before ToString, so the caller
                ' receives digits such as "1" rather than a member name. Any code writing these
                ' settings back must therefore accept the number.
                Case "SspPasswordReset".ToUpper : result = CInt(settingsCurrent.SspPasswordReset).ToString
                Case "SspLogonTechnology".ToUpper : result = CInt(settingsCurrent.SspLogonTechnology).ToString

                Case "WmpDevicelessMfa".ToUpper : result = settingsCurrent.WmpDevicelessMfa.ToString
                Case "WmpLogonTechnology".ToUpper : result = CInt(settingsCurrent.WmpLogonTechnology).ToString

                Case "AppLogoUrl".ToUpper : result = settingsCurrent.AppLogoUrl
                Case "AppLogoDescription".ToUpper : result = settingsCurrent.AppLogoDescription
                ' The public name AppEnableBiometrics maps to the AppUseBiometrics property.
                ' Renaming either side means updating this Case and the list in the error message.
                Case "AppEnableBiometrics".ToUpper : result = settingsCurrent.AppUseBiometrics.ToString
                Case "AppOtpCopyPaste".ToUpper : result = settingsCurrent.AppOtpCopyPaste.ToString
                Case "AppTransactionValidation".ToUpper : result = settingsCurrent.AppTransactionValidation.ToString

                ' Certificate settings are returned exactly as stored in the settings object.
                Case "FenrirexServerCertificate".ToUpper : result = settingsCurrent.FenrirexServerCertificate
                Case "FenrirexServerTrustedRootCertificate".ToUpper : result = settingsCurrent.FenrirexServerTrustedRootCertificate

                Case "ADUsernameCustomAttribute".ToUpper : result = settingsCurrent.ADUsernameCustomAttribute

                Case "RandomiseAdPasswordPeriod".ToUpper : result = settingsCurrent.RandomiseAdPasswordPeriod.ToString
                Case "RandomiseAdPasswordEnforced".ToUpper : result = settingsCurrent.RandomiseAdPasswordEnforced.ToString

                Case "GUIDAdministrators".ToUpper : result = settingsCurrent.GUIDAdministrators
                Case "GUIDOperators".ToUpper : result = settingsCurrent.GUIDOperators
                Case "GUIDAdministrators".ToUpper : result = settingsCurrent.GUIDAdministrators
                Case "GUIDServers".ToUpper : result = settingsCurrent.GUIDServers
                Case "GUIDRadius".ToUpper : result = settingsCurrent.GUIDRadius
                Case "GUIDADPassthrough".ToUpper : result = settingsCurrent.GUIDADPassthrough

                Case "SMTPServer1".ToUpper : result = settingsCurrent.SMTPServer1
                Case "SMTPServer2".ToUpper : result = settingsCurrent.SMTPServer2
                ' The port settings are assigned without ToString, unlike the numeric settings
                ' around them, so the stored value is returned as it is.
                Case "SMTPPort1".ToUpper : result = settingsCurrent.SMTPPort1
                Case "SMTPPort2".ToUpper : result = settingsCurrent.SMTPPort2
                Case "SMTPFromAddress".ToUpper : result = settingsCurrent.SMTPFromAddress
                Case "SMTPEnableSSL".ToUpper : result = settingsCurrent.SMTPEnableSSL.ToString
                Case "SMTPUseWindowsCredentials".ToUpper : result = settingsCurrent.SMTPUseWindowsCredentials.ToString
                ' This Case is reached only by callers that passed the admin check above.
                Case "SMTPUsername".ToUpper : result = settingsCurrent.SMTPUsername

                Case "SMSEnabled".ToUpper : result = settingsCurrent.SMSEnabled.ToString
                Case "SMSSendLimit".ToUpper : result = settingsCurrent.SMSSendLimit.ToString
                Case "SMSDefaultCountryCode".ToUpper : result = settingsCurrent.SMSDefaultCountryCode

                Case "RealTimeTokenLifespan".ToUpper : result = settingsCurrent.RealTimeTokenLifespan.ToString
                ' The public name AllowEmergencyOverride reads the AllowTemporaryAccessCode
                ' property, so the request name and the stored field differ.
                Case "AllowEmergencyOverride".ToUpper : result = settingsCurrent.AllowTemporaryAccessCode.ToString
                Case "MaxOverrideTime".ToUpper : result = settingsCurrent.MaxOverrideTime.ToString
                Case "MaxOverrideUses".ToUpper : result = settingsCurrent.MaxOverrideUses.ToString
                Case "PasswordVaultEnabled".ToUpper : result = settingsCurrent.PasswordVaultEnabled.ToString
                Case "RequirePrivateMobile".ToUpper : result = settingsCurrent.RequirePrivateMobile.ToString
                ' The Account*Action names map to properties with longer names, e.g.
                ' AccountBreachedAction reads AccountBreachedPasswordAction. Each is returned as
                ' its integer value.
                Case "AccountBreachedAction".ToUpper : result = CInt(settingsCurrent.AccountBreachedPasswordAction).ToString
                Case "AccountSharedAction".ToUpper : result = CInt(settingsCurrent.AccountSharedPasswordAction).ToString
                Case "AccountMfaDormantAction".ToUpper : result = CInt(settingsCurrent.AccountMfaDormantAction).ToString
                Case "AccountAdDormantAction".ToUpper : result = CInt(settingsCurrent.AccountAdDormantAction).ToString

                Case "AlertAdDormant".ToUpper : result = CInt(settingsCurrent.AlertAdDormant).ToString
                Case "AlertAdPasswordExpires".ToUpper : result = CInt(settingsCurrent.AlertAdPasswordExpires).ToString
                ' Day-count settings are numbers turned into text, unlike the Alert flags around
                ' them, which go through CInt.
                Case "AlertAdPasswordExpiresDays".ToUpper : result = settingsCurrent.AlertAdPasswordExpiresDays.ToString
                Case "AlertBreachPassword".ToUpper : result = CInt(settingsCurrent.AlertBreachPassword).ToString
                Case "AlertDormantAdDays".ToUpper : result = settingsCurrent.AlertDormantAdDays.ToString
                Case "AlertDormantMfaDays".ToUpper : result = settingsCurrent.AlertDormantMfaDays.ToString
                Case "AlertDormantMfaDays".ToUpper : result = settingsCurrent.AlertDormantMfaDays.ToString
                Case "AlertLicenceEvents".ToUpper : result = CInt(settingsCurrent.AlertLicenceEvents).ToString
                Case "AlertMfaAccountLockedOut".ToUpper : result = CInt(settingsCurrent.AlertMfaAccountLockedOut).ToString
                Case "AlertMfaDeviceChangeOnAccount".ToUpper : result = CInt(settingsCurrent.AlertMfaDeviceChangeOnAccount).ToString
                Case "AlertMfaDormant".ToUpper : result = CInt(settingsCurrent.AlertMfaDormant).ToString
                Case "AlertSharedPassword".ToUpper : result = CInt(settingsCurrent.AlertSharedPassword).ToString

                ' The date goes through Common.GetStringFromDate rather than ToString, so the
                ' returned text follows that helper's format rather than the server culture's.
                Case "PsmScheduleStart".ToUpper : result = Common.GetStringFromDate(settingsCurrent.PsmScheduleStart, True)
                Case "PsmScheduleRepeatCycle".ToUpper : result = CInt(settingsCurrent.PsmScheduleRepeatCycle).ToString
                Case "PsmScheduleRecur".ToUpper : result = settingsCurrent.PsmScheduleRecur.ToString

                ' DirectoryID is the second property gated by the admin check at the top of the
                ' method.
                Case "DirectoryID".ToUpper : result = settingsCurrent.DirectoryID

                Case "PinGridMatrixMinNumberOfSquares".ToUpper : result = settingsCurrent.PinGridMatrixMinNumberOfSquares.ToString
                Case "PinGridMatrixTheme".ToUpper : result = CInt(settingsCurrent.PinGridMatrixTheme).ToString
                Case "PinGridMIPHistory".ToUpper : result = settingsCurrent.PinGridMIPHistory.ToString
                Case "PinGridMIPMaxAge".ToUpper : result = settingsCurrent.PinGridMIPMaxAge.ToString
                Case "PinGridMIPMinLength".ToUpper : result = settingsCurrent.PinGridMIPMinLength.ToString
                Case "PinGridMIPMinAge".ToUpper : result = settingsCurrent.PinGridMIPMinAge.ToString
                Case "PinGridMIPComplexity".ToUpper : result = settingsCurrent.PinGridMIPComplexity.ToString
                Case "PinGridMIPMaxAdjacencies".ToUpper : result = settingsCurrent.PinGridMIPMaxAdjacencies.ToString
                ' The public name PinGridMIPMaxCellRepeats reads the
                ' PinGridMIPMaxCellUsageInstances property.
                Case "PinGridMIPMaxCellRepeats".ToUpper : result = settingsCurrent.PinGridMIPMaxCellUsageInstances.ToString
                Case "PinGridHASHLevel".ToUpper : result = settingsCurrent.PinGridHASHLevel.ToString
                Case "PinGridMessagePrefix".ToUpper : result = settingsCurrent.PinGridMessagePrefix
                Case "PinGridMIPMinNumberOfQuadrants".ToUpper : result = settingsCurrent.PinGridMIPMinNumberOfQuadrants.ToString
                Case "PinGridMatrixFontSize".ToUpper : result = settingsCurrent.PinGridMatrixFontSize.ToString
                ' The quadrant colours are returned through ToString of whatever type they hold,
                ' so their text form depends on that type.
                Case "PinGridMatrixColourQ1".ToUpper : result = settingsCurrent.PinGridMatrixColourQ1.ToString
                Case "PinGridMatrixColourQ2".ToUpper : result = settingsCurrent.PinGridMatrixColourQ2.ToString
                Case "PinGridMatrixColourQ3".ToUpper : result = settingsCurrent.PinGridMatrixColourQ3.ToString
                Case "PinGridMatrixColourQ4".ToUpper : result = settingsCurrent.PinGridMatrixColourQ4.ToString
                Case "PinGridMatrixBitmapSizeDPI".ToUpper : result = settingsCurrent.PinGridMatrixBitmapSizeDPI.ToString
                Case "PinGridMatrixHTMLEmail".ToUpper : result = settingsCurrent.PinGridMatrixHTMLEmail.ToString

                Case "PinPhraseMinNumberOfQuestions".ToUpper : result = settingsCurrent.PinPhraseMinNumberOfQuestions.ToString
                Case "PinPhraseMinAnswerLength".ToUpper : result = settingsCurrent.PinPhraseMinAnswerLength.ToString
                ' Joins the configured questions into one comma-separated string. A question that
                ' itself contains a comma is wrapped in double quotes so it is not split on read.
                ' For example, the questions "Pet?" and "City, town?" give: Pet?,"City, town?"
                Case "PinPhraseQuestions".ToUpper
                    Dim str As String = ""
                    Dim questions() As String = settingsCurrent.PinPhraseGetQuestions()
                    For Each question As String In questions
                        ' The IsNot Nothing test prevents calling Contains on a null entry. A null
                        ' question falls to the Else branch, where it interpolates as empty text
                        ' and adds just a comma.
                        If question IsNot Nothing AndAlso question.Contains(",") Then
                            ' Inside the interpolated string, the doubled quotes produce literal
                            ' quote characters around the question.
                            str = $"{str}""{question}"","
                        Else
                            str = $"{str}{question},"
                        End If
                    Next
                    ' Each pass adds a trailing comma, so the last character is removed. If there
                    ' are no questions, str is empty and is returned unchanged, avoiding a Remove
                    ' call on an empty string.
                    result = If(str.Length > 0, str.Remove(str.Length - 1, 1), str)
                Case "PinPhraseMessagePrefix".ToUpper : result = settingsCurrent.PinPhraseMessagePrefix
                Case "PinPhraseUseMultipleQuestionsPerLogin".ToUpper : result = settingsCurrent.PinPhraseUseMultipleQuestionsPerLogin.ToString
                Case "PinPassMessagePrefix".ToUpper : result = settingsCurrent.PinPassMessagePrefix
                Case "PinPassMinLength".ToUpper : result = settingsCurrent.PinPassMinLength.ToString
                Case "PinPassPINMinLength".ToUpper : result = settingsCurrent.PinPassPINMinLength.ToString
                Case "PinPassPINPosition".ToUpper : result = CInt(settingsCurrent.PinPassPINPosition).ToString
                Case "PinPassPINEnforced".ToUpper : result = settingsCurrent.PinPassPINEnforced.ToString
                Case "RADIUSFilterEnabled".ToUpper : result = settingsCurrent.RadiusFilterEnabled.ToString
                Case "ADPassthroughEnabled".ToUpper : result = settingsCurrent.ADPassthroughEnabled.ToString
                ' An unmatched name throws an ArgumentException that lists the accepted names and
                ' uses name as the parameter name. The catch below wraps it, so the caller finally
                ' sees an ApplicationException. The list here is kept by hand and must be updated
                ' whenever a Case is added or renamed.
                Case Else
                    Throw New ArgumentException($"The requested property {name} is invalid. Valid values include:{vbNewLine}" &
                                                "SchemaVersion, ToleranceLevel, TolerancePeriod, LockoutDuration, LockoutThreshold, LockoutReset, " &
                                                "SspAllowResetAdPassword, SspUnlockMasterAccountOnPasswordReset, SspAllowUpdateMobilePhoneNumber, SspAllowTokenDeviceChange, SspUrl, SspDevicelessMfa, SspPasswordReset, SspLogonTechnology, " &
                                                "WmpDevicelessMfa, WmpLogonTechnology, " &
                                                "AppLogoUrl, AppLogoDescription, AppEnableBiometrics, AppOtpCopyPaste, AppTransactionValidation, " &
                                                "FenrirexServerCertificate, FenrirexServerTrustedRootCertificate, " &
                                                "ADUsernameCustomAttribute, " &
                                                "RandomiseAdPasswordPeriod, RandomiseAdPasswordEnforced, " &
                                                "GUIDAdministrators, GUIDOperators, GUIDAdministrators, GUIDServers, GUIDRadius, GUIDADPassthrough, " &
                                                "SMTPServer1, SMTPServer2, SMTPPort1, SMTPPort2, SMTPFromAddress, SMTPEnableSSL, SMTPUseWindowsCredentials, SMTPUsername, " &
                                                "SMSEnabled, SMSSendLimit, SMSDefaultCountryCode, " &
                                                "RealTimeTokenLifespan, AllowEmergencyOverride, MaxOverrideTime, MaxOverrideUses, PasswordVaultEnabled, RequirePrivateMobile, AccountBreachedAction, AccountSharedAction, AccountMfaDormantAction, AccountAdDormantAction, " &
                                                "AlertAdDormant, AlertAdPasswordExpires, AlertAdPasswordExpiresDays, AlertBreachPassword, AlertDormantAdDays, AlertDormantMfaDays, AlertLicenceEvents, AlertMfaAccountLockedOut, AlertMfaDeviceChangeOnAccount, AlertMfaDormant, AlertSharedPassword, " &
                                                "PsmScheduleStart, PsmScheduleRepeatCycle, PsmScheduleRecur, " &
                                                "DirectoryID, " &
                                                "PinGridMatrixMinNumberOfSquares, PinGridMatrixTheme, PinGridMIPHistory, PinGridMIPMaxAge, PinGridMIPMinLength, PinGridMIPMinAge, PinGridMIPComplexity, PinGridMIPMaxAdjacencies, PinGridMIPMaxCellRepeats, PinGridHASHLevel, PinGridMessagePrefix, PinGridMatrixFontSize, PinGridMatrixColourQ1, PinGridMatrixColourQ2, PinGridMatrixColourQ3, PinGridMatrixColourQ4, PinGridMatrixBitmapSizeDPI, PinGridMatrixHTMLEmail, " &
                                                "PinPhraseMinNumberOfQuestions, PinPhraseMinAnswerLength, PinPhraseQuestions, PinPhraseMessagePrefix, PinPhraseUseMultipleQuestionsPerLogin, " &
                                                "PinPassMessagePrefix, PinPassMinLength, PinPassPINMinLength, PinPassPINPosition, PinPassPINEnforced, " &
                                                "RADIUSFilterEnabled, ADPassthroughEnabled.",
                                                name)
            End Select

            '---------------------------------------------------------------------------
            'Record the Action in the Event Log
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, $"The identity {idName} Read a property from the global settings as follows:{vbNewLine}" &
                                $"Name: {name}{vbNewLine}Value: {result}", EventLogEntryType.Information, 1670)
            ' This is reached only after a successful lookup, once the Information event-log entry
            ' recording the identity, name and value has been written.
            _log.AddText($"Returning value: {result}", True)
            ' The blank line separates this call's block from the next entry in the file log.
            _log.AddLineBlank()
            ' A successful lookup can still return an empty string when the stored string setting
            ' is empty.
            Return result
        Catch ex As Exception
            '---------------------------------------------------------------------------
            'Record the Problem in the Event Log
            _log.AddText($"An error occurred while the identity {idName} attempted to Read a property from the global settings. " &
                         $"Name: {name} Value: {result} Error: {ex.Message}", True)
            ' result holds whatever was assigned before the failure. For an unknown name that is
            ' still String.Empty, so the Value line is blank.
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, $"An error occurred while the identity {idName} attempted to Read a property from the global settings.{vbNewLine}" &
                                $"Name: {name}{vbNewLine}Value: {result}{vbNewLine}Error: {ex.Message}", EventLogEntryType.Error, 3666)
            ' Only ex.Message is carried into the new exception. No InnerException is attached, so
            ' the original type and stack trace are not passed on to the caller.
            Throw New ApplicationException($"An error occurred while the identity {idName} attempted to Read a property from the global settings.{vbNewLine}" &
                                           $"Name: {name}{vbNewLine}Value: {result}{vbNewLine}Error: {ex.Message}")
        End Try
    End Function


#End Region

#End Region

End Class
