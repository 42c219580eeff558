' Changes one named global setting through the web service for an authenticated administrator and
' records the change. The caller passes a setting name, its value as text and the GlobalSettings
' object to modify. The method logs the request to the shared Logfile, then turns away anonymous
' callers with 401 and non-administrators with 403 by returning Nothing. Otherwise it matches the
' name case-insensitively and converts the text to the property's type. Success writes an
' information entry to the Windows event log and returns a confirmation string; a bad value, a
' failed validation or an unknown name is logged, written as an error event and rethrown as an
' ApplicationException.
Imports System.Web.Services
Imports System.Web.Services.Protocols

Imports System.Web

Imports Fenrirex
Imports Fenrirex.Web.Common
Imports Fenrirex.Core
Imports Fenrirex.Common

Partial Public Class WSAPI
   Inherits WebService

   ''' <summary>
   ''' Shared, so every request handled by any WSAPI instance writes to the same Logfile. It is used
   ''' without a null check, so it must be assigned before this method runs.
   ''' </summary>
   Private Shared _log As Logfile

   ''' <summary>
   ''' Only assigns a property on the supplied globalSettings object; nothing in this method stores
   ''' that object anywhere else. globalSettings must not be Nothing, because its LoadedProtected is
   ''' read for logging before the Try block, so a null would fail without the error logging below.
   ''' The method also relies on HttpContext.Current, so it only works inside an HTTP request.
   ''' </summary>
   Private Function SetSingleSettingsProperty(name As String, value As String, globalSettings As GlobalSettings) As String

      ' Masks the value whenever the SMTPPassword setting is targeted, in any letter case.
      ' logValue, never value, is what reaches the log file, both event log entries and the
      ' exception text.
      Dim logValue As String = If(String.Equals(name, "SMTPPassword", StringComparison.OrdinalIgnoreCase), "********", value)
      _log.AddHeader2("SetSingleSettingsProperty")
      _log.AddText("Received Values                  name: " & name, True)
      _log.AddText("                                value: " & logValue, True)
      _log.AddText("                globalSettings.Loaded: " & globalSettings.LoadedProtected.ToString, True)
      _log.AddText("Identity.Name: " & GetCurrentIdentityName(), True)
      _log.AddText(String.Format("Identity.IsAuthenticated: {0}", HttpContext.Current.User.Identity.IsAuthenticated), True)
      ' The authentication check comes after the request is logged, so rejected calls still leave
      ' a trace. It returns Nothing without touching globalSettings.
      If HttpContext.Current.User.Identity.IsAuthenticated = False Then
         ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
         _log.AddLineBlank()
         Return Nothing
      End If
      ' When AdminRights(False) reports False, the 403 helper is called and Nothing is returned,
      ' so a caller must treat Nothing as "not changed" rather than as success.
      If AdminRights(False) = False Then
         ReturnHTTPStatusCode403("SetSingleSettingsProperty")
         Return Nothing
      End If
      Dim currentUserName As String = GetCurrentIdentityName()
      ' Supplies a placeholder name so the log and event messages never contain an empty identity.
      If String.IsNullOrEmpty(currentUserName) = True Then currentUserName = "{Anonymous}"
      _log.AddText(String.Format("idName: {0}", currentUserName), True)
      ' Everything from here on, including a Nothing name failing in name.ToUpper, is caught below
      ' and turned into an ApplicationException.
      Try
         ' Both sides of each comparison are upper-cased, so "smtpport1" and "SMTPPort1" pick the
         ' same branch. The external names are the Case strings, not always the property names;
         ' for example, "AllowEmergencyOverride" sets AllowTemporaryAccessCode and
         ' "AppEnableBiometrics" sets AppUseBiometrics.
         Select Case name.ToUpper
            ' CType from String to Integer uses Visual Basic conversion: "30" becomes 30, while
            ' "abc" or an empty string throws. That exception ends up in the Catch block, so the
            ' property keeps its old value.
            Case "ToleranceLevel".ToUpper : globalSettings.ToleranceLevel = CType(value, Integer)
            Case "TolerancePeriod".ToUpper : globalSettings.TolerancePeriod = CType(value, Integer)
            Case "LockoutDuration".ToUpper : globalSettings.LockoutDuration = CType(value, Integer)
            Case "LockoutThreshold".ToUpper : globalSettings.LockoutThreshold = CType(value, Integer)
            Case "LockoutReset".ToUpper : globalSettings.LockoutReset = CType(value, Integer)
            ' The Visual Basic String-to-Boolean conversion accepts "True" or "False" in any case,
            ' and numeric text too: "1" gives True and "0" gives False. Other text throws.
            Case "SspAllowResetAdPassword".ToUpper : globalSettings.SspAllowResetAdPassword = CType(value, Boolean)
            Case "SspUnlockMasterAccountOnPasswordReset".ToUpper : globalSettings.SspUnlockMasterAccountOnPasswordReset = CType(value, Boolean)
            Case "SspAllowUpdateMobilePhoneNumber".ToUpper : globalSettings.SspAllowUpdateMobilePhoneNumber = CType(value, Boolean)
            Case "SspAllowTokenDeviceChange".ToUpper : globalSettings.SspAllowTokenDeviceChange = CType(value, Boolean)
            Case "SspUrl".ToUpper
               If System.Uri.IsWellFormedUriString(value, UriKind.Absolute) = True Then
                  globalSettings.SspUrl = value
               Else
                  Throw New ArgumentException("The value provided is not a well formed Uri string.", "SspUrl")
               End If
            Case "SspDevicelessMfa".ToUpper : globalSettings.SspDevicelessMfa = CBool(value)
            ' Enum-typed settings are converted through their underlying numeric type, so the
            ' value must be the number, such as "2". A member name given as text does not convert
            ' and ends in the Catch block.
            Case "SspPasswordReset".ToUpper : globalSettings.SspPasswordReset = CType(value, SspPasswordResetOptions)
            Case "SspLogonTechnology".ToUpper : globalSettings.SspLogonTechnology = CType(value, PortalLogonTechnologies)

            Case "WmpDevicelessMfa".ToUpper : globalSettings.WmpDevicelessMfa = CType(value, Boolean)
            Case "WmpLogonTechnology".ToUpper : globalSettings.WmpLogonTechnology = CType(value, PortalLogonTechnologies)

            Case "AppLogoUrl".ToUpper
               ' Unlike SspUrl, an empty or Nothing value is accepted here, so a caller can clear
               ' the logo URL. Any non-empty value must still be an absolute URI.
               If String.IsNullOrEmpty(value) = True OrElse _
                  System.Uri.IsWellFormedUriString(value, UriKind.Absolute) = True Then
                  globalSettings.AppLogoUrl = value
               Else
                  Throw New ArgumentException("The value provided is not a well formed Uri string.", "AppLogoUrl")
               End If
            Case "AppLogoDescription".ToUpper : globalSettings.AppLogoDescription = value
            Case "AppEnableBiometrics".ToUpper : globalSettings.AppUseBiometrics = CBool(value)
            Case "AppOtpCopyPaste".ToUpper : globalSettings.AppOtpCopyPaste = CBool(value)
            Case "AppTransactionValidation".ToUpper : globalSettings.AppTransactionValidation = CBool(value)

            Case "FenrirexServerCertificate".ToUpper : globalSettings.FenrirexServerCertificate = value
            Case "FenrirexServerTrustedRootCertificate".ToUpper : globalSettings.FenrirexServerTrustedRootCertificate = value
            Case "ADUsernameCustomAttribute".ToUpper : globalSettings.ADUsernameCustomAttribute = value
            Case "RandomiseAdPasswordPeriod".ToUpper : globalSettings.RandomiseAdPasswordPeriod = CInt(value)
            Case "RandomiseAdPasswordEnforced".ToUpper : globalSettings.RandomiseAdPasswordEnforced = CBool(value)
            Case "GUIDAdministrators".ToUpper : globalSettings.GUIDAdministrators = value
            Case "GUIDOperators".ToUpper : globalSettings.GUIDOperators = value
            Case "GUIDAdministrators".ToUpper : globalSettings.GUIDAdministrators = value
            Case "GUIDServers".ToUpper : globalSettings.GUIDServers = value
            Case "GUIDRadius".ToUpper : globalSettings.GUIDRadius = value
            Case "GUIDADPassthrough".ToUpper : globalSettings.GUIDADPassthrough = value
            Case "SMTPServer1".ToUpper : globalSettings.SMTPServer1 = value
            Case "SMTPServer2".ToUpper : globalSettings.SMTPServer2 = value
            ' The port and other plain-text settings are passed through as the raw string with no
            ' conversion or range check at this point.
            Case "SMTPPort1".ToUpper : globalSettings.SMTPPort1 = value
            Case "SMTPPort2".ToUpper : globalSettings.SMTPPort2 = value
            Case "SMTPFromAddress".ToUpper : globalSettings.SMTPFromAddress = value
            Case "SMTPEnableSSL".ToUpper : globalSettings.SMTPEnableSSL = CBool(value)
            Case "SMTPUseWindowsCredentials".ToUpper : globalSettings.SMTPUseWindowsCredentials = CBool(value)
            Case "SMTPUsername".ToUpper : globalSettings.SMTPUsername = value
            Case "SMTPPassword".ToUpper : globalSettings.SMTPPassword = value
            Case "SMSSendLimit".ToUpper : globalSettings.SMSSendLimit = CInt(value)
            Case "SMSDefaultCountryCode".ToUpper : globalSettings.SMSDefaultCountryCode = value
            Case "RealTimeTokenLifespan".ToUpper : globalSettings.RealTimeTokenLifespan = CInt(value)
            ' Clients must send "AllowEmergencyOverride", although the property it changes is
            ' AllowTemporaryAccessCode.
            Case "AllowEmergencyOverride".ToUpper : globalSettings.AllowTemporaryAccessCode = CBool(value)
            Case "MaxOverrideTime".ToUpper : globalSettings.MaxOverrideTime = CInt(value)
            Case "MaxOverrideUses".ToUpper : globalSettings.MaxOverrideUses = CInt(value)
            Case "PasswordVaultEnabled".ToUpper : globalSettings.PasswordVaultEnabled = CBool(value)
            Case "RequirePrivateMobile".ToUpper : globalSettings.RequirePrivateMobile = CType(value, Boolean)
            Case "AccountBreachedAction".ToUpper : globalSettings.AccountBreachedPasswordAction = CType(value, AccountAction)
            Case "AccountSharedAction".ToUpper : globalSettings.AccountSharedPasswordAction = CType(value, AccountAction)
            Case "AccountMfaDormantAction".ToUpper : globalSettings.AccountMfaDormantAction = CType(value, AccountAction)
            Case "AccountAdDormantAction".ToUpper : globalSettings.AccountAdDormantAction = CType(value, AccountAction)

            Case "AlertAdDormant".ToUpper : globalSettings.AlertAdDormant = CType(value, SendAlertTo)
            Case "AlertAdPasswordExpires".ToUpper : globalSettings.AlertAdPasswordExpires = CType(value, SendAlertTo)
            Case "AlertAdPasswordExpiresDays".ToUpper : globalSettings.AlertAdPasswordExpiresDays = CInt(value)
            Case "AlertBreachPassword".ToUpper : globalSettings.AlertBreachPassword = CType(value, SendAlertTo)
            Case "AlertDormantAdDays".ToUpper : globalSettings.AlertDormantAdDays = CType(value, Integer)
            Case "AlertDormantMfaDays".ToUpper : globalSettings.AlertDormantMfaDays = CType(value, Integer)
            Case "AlertLicenceEvents".ToUpper : globalSettings.AlertLicenceEvents = CType(value, SendAlertTo)
            Case "AlertMfaAccountLockedOut".ToUpper : globalSettings.AlertMfaAccountLockedOut = CType(value, SendAlertTo)
            Case "AlertMfaDeviceChangeOnAccount".ToUpper : globalSettings.AlertMfaDeviceChangeOnAccount = CType(value, SendAlertTo)
            Case "AlertMfaDormant".ToUpper : globalSettings.AlertMfaDormant = CType(value, SendAlertTo)
            Case "AlertSharedPassword".ToUpper : globalSettings.AlertSharedPassword = CType(value, SendAlertTo)

            ' DateTime.Parse reads the text using the server's current culture, so a date such as
            ' "03/04" is read according to that culture. Text it cannot parse throws a
            ' FormatException, which is caught below.
            Case "PsmScheduleStart".ToUpper : globalSettings.PsmScheduleStart = DateTime.Parse(value)
            Case "PsmScheduleRepeatCycle".ToUpper : globalSettings.PsmScheduleRepeatCycle = CType(value, RepeatCycle)
            Case "PsmScheduleRecur".ToUpper : globalSettings.PsmScheduleRecur = CType(value, Integer)

            Case "PinGridMatrixMinNumberOfSquares".ToUpper : globalSettings.PinGridMatrixMinNumberOfSquares = CType(value, Integer)
            Case "PinGridMatrixTheme".ToUpper : globalSettings.PinGridMatrixTheme = CType(value, MatrixThemes)
            Case "PinGridMIPHistory".ToUpper : globalSettings.PinGridMIPHistory = CType(value, Integer)
            Case "PinGridMIPMaxAge".ToUpper : globalSettings.PinGridMIPMaxAge = CType(value, Integer)
            Case "PinGridMIPMinLength".ToUpper : globalSettings.PinGridMIPMinLength = CType(value, Integer)
            Case "PinGridMIPMinAge".ToUpper
               globalSettings.PinGridMIPMinAge = CType(value, Integer)
            Case "PinGridMIPComplexity".ToUpper : globalSettings.PinGridMIPComplexity = CType(value, Integer)
            Case "PinGridMIPMaxAdjacencies".ToUpper : globalSettings.PinGridMIPMaxAdjacencies = CType(value, Integer)
            ' The external name "PinGridMIPMaxCellRepeats" maps onto
            ' PinGridMIPMaxCellUsageInstances.
            Case "PinGridMIPMaxCellRepeats".ToUpper : globalSettings.PinGridMIPMaxCellUsageInstances = CType(value, Integer)

            Case "PinGridHASHLevel".ToUpper : globalSettings.PinGridHASHLevel = CType(value, Integer)
            Case "PinGridMessagePrefix".ToUpper : globalSettings.PinGridMessagePrefix = value
            Case "PinGridMIPMinNumberOfQuadrants".ToUpper : globalSettings.PinGridMIPMinNumberOfQuadrants = CType(value, Integer)
            Case "PinGridMatrixFontSize".ToUpper : globalSettings.PinGridMatrixFontSize = CType(value, Integer)
            Case "PinGridMatrixColourQ1".ToUpper : globalSettings.PinGridMatrixColourQ1 = CType(value, Integer)
            Case "PinGridMatrixColourQ2".ToUpper : globalSettings.PinGridMatrixColourQ2 = CType(value, Integer)
            Case "PinGridMatrixColourQ3".ToUpper : globalSettings.PinGridMatrixColourQ3 = CType(value, Integer)
            Case "PinGridMatrixColourQ4".ToUpper : globalSettings.PinGridMatrixColourQ4 = CType(value, Integer)
            Case "PinGridMatrixBitmapSizeDPI".ToUpper : globalSettings.PinGridMatrixBitmapSizeDPI = CType(value, Integer)
            Case "PinGridMatrixHTMLEmail".ToUpper : globalSettings.PinGridMatrixHTMLEmail = CType(value, Boolean)

            Case "PinPhraseMinNumberOfQuestions".ToUpper : globalSettings.PinPhraseMinNumberOfQuestions = CType(value, Integer)
            Case "PinPhraseMinAnswerLength".ToUpper : globalSettings.PinPhraseMinAnswerLength = CType(value, Integer)
            ' The question list is deliberately refused here, so a request naming it always ends
            ' in the Catch block with this message. The message points to the dedicated question
            ' functions instead.
            Case "PinPhraseQuestions".ToUpper : Throw New ArgumentException("The PinPhraseQuestions property can not be set directly. Use the PinPhraseAddQuestion, PinPhraseEditQuestion and PinPhraseRemoveQuestion functions.", "PinPhraseQuestions")
            Case "PinPhraseMessagePrefix".ToUpper : globalSettings.PinPhraseMessagePrefix = value
            Case "PinPhraseUseMultipleQuestionsPerLogin".ToUpper : globalSettings.PinPhraseUseMultipleQuestionsPerLogin = CType(value, Boolean)

            Case "PinPassMessagePrefix".ToUpper : globalSettings.PinPassMessagePrefix = value
            Case "PinPassMinLength".ToUpper : globalSettings.PinPassMinLength = CType(value, Integer)
            Case "PinPassPINMinLength".ToUpper : globalSettings.PinPassPINMinLength = CType(value, Integer)
            Case "PinPassPINPosition".ToUpper : globalSettings.PinPassPINPosition = CType(value, PINPositions)
            Case "PinPassPINEnforced".ToUpper : globalSettings.PinPassPINEnforced = CType(value, Boolean)

            Case "RADIUSFilterEnabled".ToUpper : globalSettings.RadiusFilterEnabled = CType(value, Boolean)
            Case "ADPassthroughEnabled".ToUpper : globalSettings.ADPassthroughEnabled = CType(value, Boolean)

            Case Else
               ' Any name not matched above is rejected with an ArgumentException whose message
               ' lists accepted names. That list is hand-written text, so a new Case added above
               ' also needs adding here for the message to mention it.
               Throw New ArgumentException(String.Format("The requested property {0} is invalid. Valid values include:", name) & vbCrLf & _
               "ToleranceLevel, TolerancePeriod, LockoutDuration, LockoutThreshold, LockoutReset, SspAllowResetAdPassword, SspUnlockMasterAccountOnPasswordReset, SspAllowUpdateMobilePhoneNumber, SspAllowTokenDeviceChange, SspUrl, SspDevicelessMfa, SspPasswordReset, SspLogonTechnology, WmpDevicelessMfa, WmpLogonTechnology, AppLogoUrl, AppLogoDescription, " & _
               "AppEnableBiometrics, AppOtpCopyPaste, AppTransactionValidation, " & _
               "FenrirexServerCertificate, FenrirexServerTrustedRootCertificate, ADUsernameCustomAttribute, RandomiseAdPasswordPeriod, RandomiseAdPasswordEnforced, GUIDAdministrators, GUIDOperators, GUIDAdministrators, GUIDServers, GUIDRadius, GUIDADPassthrough, SMTPServer1, " & _
               "SMTPServer2, SMTPPort1, SMTPPort2, SMTPFromAddress, SMTPEnableSSL, SMTPUseWindowsCredentials, SMTPUsername, SMTPPassword, SMSSendLimit, SMSDefaultCountryCode, " & _
               "RealTimeTokenLifespan, AllowEmergencyOverride, MaxOverrideTime, MaxOverrideUses, PasswordVaultEnabled, RequirePrivateMobile, " & _
               "AccountBreachedAction, AccountSharedAction, AccountMfaDormantAction, AccountAdDormantAction, " & _
               "AlertBreachPassword, AlertDormantAdDays, AlertDormantMfaDays, AlertLicenceEvents, AlertMfaAccountLockedOut, AlertMfaDeviceChangeOnAccount, AlertMfaDormant, AlertSharedPassword, PsmScheduleRepeatCycle, PsmScheduleRecur, " & _
               "PinGridMatrixMinNumberOfSquares, PinGridMatrixTheme, PinGridMIPHistory, PinGridMIPMaxAge, PinGridMIPMinLength, PinGridMIPMinAge, PinGridMIPComplexity, PinGridMIPMaxAdjacencies, PinGridMIPMaxCellRepeats, PinGridHASHLevel, PinGridMessagePrefix, " & _
               "PinGridMatrixFontSize, PinGridMatrixColourQ1, PinGridMatrixColourQ2, PinGridMatrixColourQ3, PinGridMatrixColourQ4, PinGridMatrixBitmapSizeDPI, PinGridMatrixHTMLEmail, " & _
               "PinPhraseMinNumberOfQuestions, PinPhraseMinAnswerLength, PinPhraseMessagePrefix, PinPhraseUseMultipleQuestionsPerLogin, PinPassMessagePrefix, PinPassMinLength, PinPassPINMinLength, PinPassPINPosition, PinPassPINEnforced, " & _
               "RADIUSFilterEnabled, ADPassthroughEnabled.", "name")
         End Select
         ' Reached only after a successful assignment. Event ID 1669 marks a successful change,
         ' with the masked value. The same confirmation goes to the log file and back to the
         ' caller.
         EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} changed a property in the global settings as follows:{1}Name: {2}{3}Value: {4}", currentUserName, vbCrLf, name, vbCrLf, logValue), EventLogEntryType.Information, 1669)
         _log.AddText(String.Format("The requested property ""{0}"" has been updated.", name), True)
         _log.AddLineBlank()
         Return String.Format("The requested property ""{0}"" has been updated.", name)

      Catch ex As Exception
         ' Records the failure in the log file with the identity, the name, the masked value and
         ' only the exception's message.
         _log.AddText(String.Format("An error occurred while the identity {0} attempted to Save a property to the global settings. Name: {1}" & _
                                    " Value: {2} Error: {3}", currentUserName, name, logValue, ex.Message), True)
         ' Event ID 3665 is used for every failed change, whatever the cause: an unknown name, a
         ' bad conversion, a rejected URI or the refused question list.
         EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred while the identity {0} attempted to Save a property to the global settings.{1}Name: {2}{3}Value: {4}{5}Error: {6}", currentUserName, vbCrLf, name, vbCrLf, logValue, vbCrLf, ex.Message), EventLogEntryType.Error, 3665)
         ' Every failure reaches the caller as an ApplicationException. Only the original
         ' exception's message is copied into the text, so callers cannot tell, for example, an
         ' InvalidCastException from an ArgumentException by type.
         Throw New ApplicationException(String.Format("An error occurred while the identity {0} attempted to Save a property to the global settings.{1}Name: {2}{3}Value: {4}{5}Error: {6}", currentUserName, vbCrLf, name, vbCrLf, logValue, vbCrLf, ex.Message))
      End Try

   End Function

End Class
