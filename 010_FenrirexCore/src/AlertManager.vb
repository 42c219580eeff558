' Sends HTML email alerts for MFA account lockouts, MFA device changes, password reset codes,
' breached, shared, expiring and dormant password findings, and licence events. Recipients are the
' user, the user's manager and the administrators role, and each is enabled by a flag in the
' global settings. Each public method logs its inputs and does nothing unless
' Common.IsAuthenticationServer is true. It then fills a Messages HTML object with a template name
' for that recipient and hands it to SendAlert, which passes it to the shared Message instance and
' absorbs send errors. Manager addresses are read from a global catalog entry on every call, while
' administrator addresses are loaded on first need and cached for the life of the instance. After
' each hand-off an information entry is written to the event log, and device changes also trigger
' a CMS callback when one is enabled.
Imports System.DirectoryServices
Imports System.Text

Public Class AlertManager

#Region "Constants / Enums"

   ''' <summary>
   ''' Template file names that are assigned to HtmlTemplateFileName. Each alert family has a user,
   ''' a manager and an administrator variant, and the recipient branch that builds the message
   ''' picks which one is used.
   ''' </summary>
   Public Const ALERT_USER_LOCKED_OUT_TEMPLATE As String = "AlertUserLockedOutTemplate.html"
   Public Const ALERT_MANAGER_LOCKED_OUT_TEMPLATE As String = "AlertManagerLockedOutTemplate.html"
   Public Const ALERT_ADMINISTRATOR_LOCKED_OUT_TEMPLATE As String = "AlertAdministratorLockedOutTemplate.html"

   Public Const ALERT_USER_BREACH_SHARED_EXPIRING_DORMANT_TEMPLATE As String = "AlertUserBreachSharedExpiringDormantTemplate.html"
   Public Const ALERT_MANAGER_BREACH_SHARED_EXPIRING_DORMANT_TEMPLATE As String = "AlertManagerBreachSharedExpiringDormantTemplate.html"
   Public Const ALERT_ADMINISTRATOR_BREACH_SHARED_EXPIRING_DORMANT_TEMPLATE As String = "AlertAdministratorBreachSharedExpiringDormantTemplate.html"

   Public Const ALERT_USER_DEVICE_CHANGE_TEMPLATE As String = "AlertUserDeviceChangeTemplate.html"
   Public Const ALERT_MANAGER_DEVICE_CHANGE_TEMPLATE As String = "AlertManagerDeviceChangeTemplate.html"
   Public Const ALERT_ADMINISTRATOR_DEVICE_CHANGE_TEMPLATE As String = "AlertAdministratorDeviceChangeTemplate.html"

   ''' <summary>
   ''' Licence alerts go only to administrators and password reset codes go only to the user, so
   ''' each of these has a single template.
   ''' </summary>
   Public Const ALERT_LICENCE_TEMPLATE As String = "AlertLicenceTemplate.html"

   Public Const ALERT_PASSWORD_RESET_TEMPLATE As String = "PasswordResetTemplate.html"

   ''' <summary>
   ''' Selects which settings property and which account action apply in the two breach, shared,
   ''' expiring and dormant methods. BlankPassword has no Case in either of their Select blocks, so
   ''' its flags stay False and the call ends by logging "Alert recipient not configured."
   ''' </summary>
   Public Enum AlertType
      SharedPassword = 0
      BreachedPassword = 1
      ExpiringPassword = 2
      DormantAd = 3
      DormantMfa = 4
      BlankPassword = 5
   End Enum

   ''' <summary>
   ''' Copied into the device change message and used to pick which CMS callback runs. Add, Remove
   ''' and Status each map to a different proxy call.
   ''' </summary>
   Public Enum DeviceChangeAction
      Add = 0
      Remove = 1
      Status = 2
   End Enum

#End Region

#Region " Member Variables "

   ''' <summary>
   ''' Fetched once from the Singleton in the constructor. Every recipient flag, account action, URL
   ''' and threshold used by the alert methods is read from this object.
   ''' </summary>
   Private _globalSettings As GlobalSettings
   Private _domainControllerManager As DomainControllerManager
   ''' <summary>
   ''' Log supplied by the caller. Each public method opens a header on it, records its inputs, and
   ''' normally closes its section with a blank line.
   ''' </summary>
   Private _log As Logfile
   ''' <summary>
   ''' One sender shared by every alert built by this instance. Only SendAlert touches it.
   ''' </summary>
   Private _message As Message
   ''' <summary>
   ''' Starts as Nothing and is filled by LoadAdministratorMailAddresses on the first administrator
   ''' alert. Once assigned it is never replaced, so later changes to role membership are not seen
   ''' until a new AlertManager is created.
   ''' </summary>
   Private _adminEmailAddresses As List(Of String)

#End Region

#Region "C'Tor"

   ''' <summary>
   ''' Takes the caller's log but pulls the settings and the domain controller manager from the
   ''' Singleton. The administrator address list is not loaded here; it is loaded on first need.
   ''' </summary>
   Sub New(log As Logfile)
      _globalSettings = Singleton.Instance().GetGlobalSettings()
      _domainControllerManager = Singleton.Instance().GetDomainControllerManager()
      _log = log
      _message = New Message()
   End Sub

#End Region

#Region "Public Methods"

   ''' <summary>
   ''' Emails the configured recipients about an MFA device being added, removed or changing status.
   ''' Separately from the emails, it notifies the CMS when callbacks are enabled. deviceType is
   ''' turned into its display string once, and that string goes to the log and all three messages,
   ''' while the CMS calls receive the raw enum value.
   ''' </summary>
   Public Sub SendDeviceChangeAlert(user As User, action As AlertManager.DeviceChangeAction, deviceID As String, deviceType As DeviceTypes, deviceStatus As Boolean)
      Dim deviceTypeString As String = Device.DeviceTypeToString(deviceType)

      _log.AddHeader1("SendDeviceChangeAlert")
      _log.AddText("Received                         user: " & user.ToString(), True, "SendDeviceChangeAlert")
      _log.AddText("                               action: " & action.ToString(), True, "SendDeviceChangeAlert")
      _log.AddText("                             deviceID: " & deviceID, True, "SendDeviceChangeAlert")
      _log.AddText("                           deviceType: " & deviceTypeString, True, "SendDeviceChangeAlert")
      _log.AddText("                         deviceStatus: " & deviceStatus.ToString(), True, "SendDeviceChangeAlert")

      ' On a non-authentication server nothing happens at all, not even the CMS callback, because
      ' the callback sits inside this branch.
      If Common.IsAuthenticationServer() Then

         ' This combined test only decides whether to log "Alert recipient not configured." Each
         ' recipient block below re-checks its own flag. For example, a setting of User plus
         ' Administrators runs the user and administrator blocks and skips the manager block.
         If _globalSettings.AlertMfaDeviceChangeOnAccount.HasFlag(SendAlertTo.User) OrElse
               _globalSettings.AlertMfaDeviceChangeOnAccount.HasFlag(SendAlertTo.Manager) OrElse
               _globalSettings.AlertMfaDeviceChangeOnAccount.HasFlag(SendAlertTo.Administrators) Then

            ' send alert to user
            If _globalSettings.AlertMfaDeviceChangeOnAccount.HasFlag(SendAlertTo.User) Then

               ' A missing user address skips only the user email; the manager and administrator
               ' blocks still run.
               If String.IsNullOrEmpty(user.MailAddress) Then
                  _log.AddText(String.Format("No email address was found for the user account: {0}", user), True, "SendDeviceChangeAlert")
               Else
                  _log.AddText(String.Format("Sending MfaDeviceChangeOnAccount Alert to User: {0}", user), True, "SendDeviceChangeAlert")
                  Try
                     ' Only the user's copy receives SSPURL. The manager and administrator
                     ' messages built below leave it at the message default.
                     Dim altUser As New Messages.HtmlAlertDeviceChange()
                     altUser.FirstName = user.FirstName
                     altUser.LastName = user.LastName
                     altUser.EmailAddressTo = user.MailAddress

                     altUser.Action = action
                     altUser.DeviceID = deviceID
                     altUser.DeviceType = deviceTypeString
                     altUser.DeviceStatus = deviceStatus

                     altUser.SSPURL = _globalSettings.SspUrl

                     altUser.HtmlTemplateFileName = AlertManager.ALERT_USER_DEVICE_CHANGE_TEMPLATE
                     ' SendAlert catches its own exceptions, so the event log entry below is
                     ' written even when the mail could not be delivered. The surrounding Catch
                     ' therefore only sees errors raised while filling the message or writing the
                     ' event entry.
                     SendAlert(altUser)

                     ' Add event log entry for alert
                     Dim alertDetails As New StringBuilder()
                     ' The details are read back from the message object, so the event entry
                     ' records exactly the values handed to the sender.
                     alertDetails.AppendLine("Alert details:")
                     alertDetails.AppendLine(String.Format("Action: {0}", altUser.Action))
                     alertDetails.AppendLine(String.Format("DeviceID: {0}", altUser.DeviceID))
                     alertDetails.AppendLine(String.Format("DeviceType: {0}", altUser.DeviceType))
                     alertDetails.AppendLine(String.Format("DeviceStatus: {0}", altUser.DeviceStatus))

                     ' Each recipient kind of this alert has its own event id: 2002 for the user,
                     ' 2003 for the manager and 2004 for the administrators.
                     EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("An MFA device change alert was sent to {0} using the email address: {1}{2}{3}{4}", user, altUser.EmailAddressTo, vbCrLf, vbCrLf, alertDetails), EventLogEntryType.Information, 2002, user.AccountSid)
                  Catch ex As Exception
                     _log.AddText(String.Format("Unable to create HTML Alert object: {0}", ex), True, "SendDeviceChangeAlert")
                  End Try

               End If
            End If

            ' send alert to manager
            If _globalSettings.AlertMfaDeviceChangeOnAccount.HasFlag(SendAlertTo.Manager) Then
               ' Queries the directory on every call. An empty string comes back when the user has
               ' no ManagerDn or the manager entry has no usable mail value, and in that case only
               ' a log line is written.
               Dim managerEmailAddress As String = GetManagerMailAddress(user)

               If String.IsNullOrEmpty(managerEmailAddress) Then
                  _log.AddText(String.Format("No email address was found for the manager account DN: {0}", user.ManagerDn), True, "SendDeviceChangeAlert")
               Else
                  _log.AddText(String.Format("Sending MfaDeviceChangeOnAccount Alert to Manager: {0}", user.ManagerDn), True, "SendDeviceChangeAlert")
                  Try
                     Dim altManager As New Messages.HtmlAlertDeviceChange()
                     altManager.FirstName = user.FirstName
                     altManager.LastName = user.LastName
                     altManager.EmailAddressTo = managerEmailAddress

                     altManager.Action = action
                     altManager.DeviceID = deviceID
                     altManager.DeviceType = deviceTypeString
                     altManager.DeviceStatus = deviceStatus

                     altManager.HtmlTemplateFileName = AlertManager.ALERT_MANAGER_DEVICE_CHANGE_TEMPLATE
                     SendAlert(altManager)

                     ' Add event log entry for alert
                     Dim alertDetails As New StringBuilder()
                     alertDetails.AppendLine("Alert details:")
                     alertDetails.AppendLine(String.Format("Action: {0}", altManager.Action))
                     alertDetails.AppendLine(String.Format("DeviceID: {0}", altManager.DeviceID))
                     alertDetails.AppendLine(String.Format("DeviceType: {0}", altManager.DeviceType))
                     alertDetails.AppendLine(String.Format("DeviceStatus: {0}", altManager.DeviceStatus))

                     EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("An MFA device change alert was sent to the manager of {0} using the email address: {1}{2}{3}{4}", user, altManager.EmailAddressTo, vbCrLf, vbCrLf, alertDetails), EventLogEntryType.Information, 2003, user.AccountSid)
                  Catch ex As Exception
                     _log.AddText(String.Format("Unable to create HTML Alert object: {0}", ex), True, "SendDeviceChangeAlert")
                  End Try

               End If
            End If

            ' send alert to administrators
            If _globalSettings.AlertMfaDeviceChangeOnAccount.HasFlag(SendAlertTo.Administrators) Then

               ' load domain administrator mail addresses
               If _adminEmailAddresses Is Nothing OrElse _adminEmailAddresses.Count = 0 Then
                  ' LoadAdministratorMailAddresses assigns only when the list is Nothing. An
                  ' already loaded empty list therefore stays empty, and the Count check below
                  ' logs the failure.
                  LoadAdministratorMailAddresses()
               End If

               ' With no addresses, no email is sent and no event log entry is written for
               ' administrators.
               If _adminEmailAddresses.Count = 0 Then
                  _log.AddText("No email addressed were found for any Fenrirex Administrator accounts. Unable to send email to any administrators.", True, "SendDeviceChangeAlert")
               Else
                  _log.AddText("Sending MfaDeviceChangeOnAccount Alert to Administrators", True, "SendDeviceChangeAlert")
                  Try
                     ' A single message object serves every administrator. Only EmailAddressTo
                     ' changes on each pass, so the fields set before the loop are identical for
                     ' all recipients.
                     Dim altAdmin As New Messages.HtmlAlertDeviceChange()
                     altAdmin.FirstName = user.FirstName
                     altAdmin.LastName = user.LastName

                     altAdmin.Action = action
                     altAdmin.DeviceID = deviceID
                     altAdmin.DeviceType = deviceTypeString
                     altAdmin.DeviceStatus = deviceStatus

                     altAdmin.HtmlTemplateFileName = AlertManager.ALERT_ADMINISTRATOR_DEVICE_CHANGE_TEMPLATE

                     For Each email As String In _adminEmailAddresses
                        _log.AddText(String.Format("Sending alert to: {0}", email), True, "SendDeviceChangeAlert")
                        altAdmin.EmailAddressTo = email
                        ' A failed send to one address is absorbed inside SendAlert, so the loop
                        ' carries on to the remaining administrators.
                        SendAlert(altAdmin)
                     Next

                     ' Add event log entry for alert
                     Dim alertDetails As New StringBuilder()
                     alertDetails.AppendLine("Alert details:")
                     alertDetails.AppendLine(String.Format("Action: {0}", altAdmin.Action))
                     alertDetails.AppendLine(String.Format("DeviceID: {0}", altAdmin.DeviceID))
                     alertDetails.AppendLine(String.Format("DeviceType: {0}", altAdmin.DeviceType))
                     alertDetails.AppendLine(String.Format("DeviceStatus: {0}", altAdmin.DeviceStatus))

                     ' A single entry lists all administrator addresses joined with ", ", rather
                     ' than one entry per recipient.
                     EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("An MFA device change alert for {0} was sent to all administrators using the email address: {1}{2}{3}{4}", user, String.Join(", ", _adminEmailAddresses), vbCrLf, vbCrLf, alertDetails), EventLogEntryType.Information, 2004, user.AccountSid)
                  Catch ex As Exception
                     _log.AddText(String.Format("Unable to create HTML Alert object: {0}", ex), True, "SendDeviceChangeAlert")
                  End Try

               End If
            End If

         Else
            _log.AddText("Alert recipient not configured.", True, "SendDeviceChangeAlert")
         End If

         ' Check if the FenrirexCenter is enabled for this server and if so, perform a callback
         If _globalSettings.CmsSettings.CmsCallbackEnabled Then
            Try
               ' Each action sends a different set of arguments. Add passes the account name,
               ' device id, type and status. Remove passes only the id and type. Status passes the
               ' id, type and new status.
               Select Case action
                  Case AlertManager.DeviceChangeAction.Add
                     _log.AddText("CmsCallback - TokenHardwareAdded", True, "SendDeviceChangeAlert")
                     ' The null-conditional operators skip the call without error when the channel
                     ' or its proxy is Nothing. The log line above is still written in that case,
                     ' so it does not prove that the callback reached the CMS.
                     Singleton.Instance().GetWindowsServiceCmsEventsChannel()?.Proxy?.TokenHardwareAdded(user.AccountName, deviceID, deviceType, deviceStatus)
                  Case AlertManager.DeviceChangeAction.Remove
                     _log.AddText("CmsCallback - TokenHardwareRemoved", True, "SendDeviceChangeAlert")
                     Singleton.Instance().GetWindowsServiceCmsEventsChannel()?.Proxy?.TokenHardwareRemoved(deviceID, deviceType)
                  Case AlertManager.DeviceChangeAction.Status
                     _log.AddText("CmsCallback - TokenHardwareEnabled", True, "SendDeviceChangeAlert")
                     Singleton.Instance().GetWindowsServiceCmsEventsChannel()?.Proxy?.TokenHardwareEnabled(deviceID, deviceType, deviceStatus)
               End Select
            Catch ex As Exception
               ' Callback failures are logged and swallowed, so they never reach the caller of the
               ' alert.
               _log.AddText(String.Format("Unabled to peform CmsCallback: {0}", ex), True, "SendDeviceChangeAlert")
            End Try
         End If

      Else
         _log.AddText("Is not an Fenrirex Authentication Server. Alert not sent.", True, "SendDeviceChangeAlert")
      End If

      ' Reached on every path of this method, so each call closes its log section with a blank
      ' line.
      _log.AddLineBlank()
   End Sub

   ''' <summary>
   ''' Emails the recipients selected by AlertMfaAccountLockedOut that the user's MFA account is
   ''' locked out, passing the configured LockoutDuration into every copy. Its branching and error
   ''' handling follow SendDeviceChangeAlert, but without the CMS callback.
   ''' </summary>
   Public Sub SendLockoutAlert(user As User)
      _log.AddHeader1("SendLockOutAlert")
      _log.AddText("Received                         user: " & user.ToString(), True, "SendLockoutAlert")

      If Common.IsAuthenticationServer() Then

         ' As in the device change path, this combined check only chooses between the recipient
         ' blocks and the "not configured" log line; each block re-checks its own flag.
         If _globalSettings.AlertMfaAccountLockedOut.HasFlag(SendAlertTo.User) OrElse
               _globalSettings.AlertMfaAccountLockedOut.HasFlag(SendAlertTo.Manager) OrElse
               _globalSettings.AlertMfaAccountLockedOut.HasFlag(SendAlertTo.Administrators) Then

            ' send alert to user
            If _globalSettings.AlertMfaAccountLockedOut.HasFlag(SendAlertTo.User) Then

               If String.IsNullOrEmpty(user.MailAddress) Then
                  _log.AddText(String.Format("No email address was found for the user account: {0}", user), True, "SendLockoutAlert")
               Else
                  _log.AddText(String.Format("Sending AccountLockedOut Alert to User: {0}", user), True, "SendLockoutAlert")
                  Try
                     Dim altUser As New Messages.HtmlAlertLockedOut()
                     altUser.FirstName = user.FirstName
                     altUser.LastName = user.LastName
                     altUser.EmailAddressTo = user.MailAddress
                     ' The same LockoutDuration setting goes to all three recipient kinds and is
                     ' repeated in each event log entry's details.
                     altUser.LockoutDuration = _globalSettings.LockoutDuration

                     altUser.HtmlTemplateFileName = AlertManager.ALERT_USER_LOCKED_OUT_TEMPLATE

                     If _globalSettings.SspAllowUnlockMasterAccount Then 'Add SSP URL if master account is allowed lockout
                        altUser.SSPURL = _globalSettings.SspUrl
                     End If

                     ' When SspAllowUnlockMasterAccount is off, SSPURL keeps whatever default the
                     ' message object has.
                     SendAlert(altUser)

                     ' Add event log entry for alert
                     Dim alertDetails As New StringBuilder()
                     alertDetails.AppendLine("Alert details:")
                     alertDetails.AppendLine(String.Format("LockoutDuration: {0}", altUser.LockoutDuration))
                     ' Event ids 1998, 1999 and 2000 separate the user, manager and administrator
                     ' lockout alerts.
                     EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("An account lockout alert was sent to {0} using the email address: {1}{2}{3}{4}", user, altUser.EmailAddressTo, vbCrLf, vbCrLf, alertDetails), EventLogEntryType.Information, 1998, user.AccountSid)
                  Catch ex As Exception
                     _log.AddText(String.Format("Unable to create HTML Alert object: {0}", ex), True, "SendLockoutAlert")
                  End Try

               End If
            End If

            ' send alert to manager
            If _globalSettings.AlertMfaAccountLockedOut.HasFlag(SendAlertTo.Manager) Then
               ' Same lookup as in the device change alert: no ManagerDn, or no mail value on the
               ' manager entry, yields an empty string and only a log line.
               Dim managerEmailAddress As String = GetManagerMailAddress(user)

               If String.IsNullOrEmpty(managerEmailAddress) Then
                  _log.AddText(String.Format("No email address was found for the manager account DN: {0}", user.ManagerDn), True, "SendLockoutAlert")
               Else
                  _log.AddText(String.Format("Sending AccountLockedOut Alert to Manager: {0}", user.ManagerDn), True, "SendLockoutAlert")
                  Try
                     Dim altManager As New Messages.HtmlAlertLockedOut()
                     altManager.FirstName = user.FirstName
                     altManager.LastName = user.LastName
                     altManager.EmailAddressTo = managerEmailAddress
                     altManager.LockoutDuration = _globalSettings.LockoutDuration
                     altManager.HtmlTemplateFileName = AlertManager.ALERT_MANAGER_LOCKED_OUT_TEMPLATE
                     SendAlert(altManager)

                     ' Add event log entry for alert
                     Dim alertDetails As New StringBuilder()
                     alertDetails.AppendLine("Alert details:")
                     alertDetails.AppendLine(String.Format("LockoutDuration: {0}", altManager.LockoutDuration))
                     EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("An account lockout alert was sent to the manager of {0} using the email address: {1}{2}{3}{4}", user, altManager.EmailAddressTo, vbCrLf, vbCrLf, alertDetails), EventLogEntryType.Information, 1999, user.AccountSid)
                  Catch ex As Exception
                     _log.AddText(String.Format("Unable to create HTML Alert object: {0}", ex), True, "SendLockoutAlert")
                  End Try

               End If
            End If

            ' send alert to administrators
            If _globalSettings.AlertMfaAccountLockedOut.HasFlag(SendAlertTo.Administrators) Then

               ' load domain administrator mail addresses
               If _adminEmailAddresses Is Nothing OrElse _adminEmailAddresses.Count = 0 Then
                  ' Shares the cached list with the other administrator alerts of this instance,
                  ' so a list loaded by an earlier alert is reused here.
                  LoadAdministratorMailAddresses()
               End If

               If _adminEmailAddresses.Count = 0 Then
                  _log.AddText("No email addressed were found for any Fenrirex Administrator accounts. Unable to send email to any administrators.", True, "SendLockoutAlert")
               Else
                  _log.AddText("Sending MfaAccountLockedOut Alert to Administrators", True, "SendLockoutAlert")
                  Try
                     ' The administrator copy carries no SSPURL and is reused for every address in
                     ' the loop. One event entry is written after the loop for all recipients
                     ' together.
                     Dim altAdmin As New Messages.HtmlAlertLockedOut()
                     altAdmin.FirstName = user.FirstName
                     altAdmin.LastName = user.LastName
                     altAdmin.LockoutDuration = _globalSettings.LockoutDuration

                     altAdmin.HtmlTemplateFileName = AlertManager.ALERT_ADMINISTRATOR_LOCKED_OUT_TEMPLATE

                     For Each email As String In _adminEmailAddresses
                        _log.AddText(String.Format("Sending alert to: {0}", email), True, "SendLockoutAlert")
                        altAdmin.EmailAddressTo = email
                        SendAlert(altAdmin)
                     Next

                     ' Add event log entry for alert
                     Dim alertDetails As New StringBuilder()
                     alertDetails.AppendLine("Alert details:")
                     alertDetails.AppendLine(String.Format("LockoutDuration: {0}", altAdmin.LockoutDuration))
                     EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("An account lockout alert for {0} was sent to all administrators using the email address: {1}{2}{3}{4}", user, String.Join(", ", _adminEmailAddresses), vbCrLf, vbCrLf, alertDetails), EventLogEntryType.Information, 2000, user.AccountSid)
                  Catch ex As Exception
                     _log.AddText(String.Format("Unable to create HTML Alert object: {0}", ex), True, "SendLockoutAlert")
                  End Try

               End If
            End If

         Else
            _log.AddText("Alert recipient not configured.", True, "SendLockoutAlert")
         End If

      Else
         _log.AddText("Is not an Fenrirex Authentication Server. Alert not sent.", True, "SendLockoutAlert")
      End If

      _log.AddLineBlank()
   End Sub

   ''' <summary>
   ''' Emails a password reset code to one of the user's addresses: MailAddress by default, or
   ''' MailAddress2 when useAlternate is True. There is no manager or administrator variant and no
   ''' settings flag; only the authentication server check gates the send.
   ''' </summary>
   Public Sub SendPasswordResetAlert(user As User, code As String, Optional useAlternate As Boolean = False)
      _log.AddHeader1("SendPasswordResetAlert")
      _log.AddText("Received                         user: " & user.ToString(), True, "SendPasswordResetAlert")
      ' The code is never written to the log file or the event log; only the message object
      ' receives it. Any new log line added here should keep it out the same way.
      _log.AddText("                                 code: (hidden)", True, "SendPasswordResetAlert")
      _log.AddText("                         useAlternate: " & useAlternate.ToString(), True, "SendPasswordResetAlert")

      If Common.IsAuthenticationServer() Then
         Dim reciepientEmailAddress As String = String.Empty

         If useAlternate Then
            ' With useAlternate set and no MailAddress2, the method logs and returns without
            ' sending anything. Exit Sub also skips the closing blank log line.
            If String.IsNullOrEmpty(user.MailAddress2) Then
               _log.AddText(String.Format("No alternate email address was found for the user account, using primary email address: {0}", user), True, "SendPasswordResetAlert")
               Exit Sub
            Else
               reciepientEmailAddress = user.MailAddress2
            End If
         Else
            If String.IsNullOrEmpty(user.MailAddress) Then
               _log.AddText(String.Format("No email address was found for the user account: {0}", user), True, "SendPasswordResetAlert")
               ' This Exit Sub likewise leaves the log section without its closing blank line.
               Exit Sub
            Else
               reciepientEmailAddress = user.MailAddress
            End If
         End If

         _log.AddText(String.Format("Sending PasswordReset Alert to Email: {0} for User: {1}", reciepientEmailAddress, user), True, "SendPasswordResetAlert")
         Try
            ' AccountName and SSPURL are set unconditionally here, unlike the lockout alert, which
            ' adds the URL only under a setting.
            Dim htmlObj As New Messages.HtmlPasswordReset()
            htmlObj.FirstName = user.FirstName
            htmlObj.LastName = user.LastName
            htmlObj.AccountName = user.AccountName
            htmlObj.EmailAddressTo = reciepientEmailAddress
            htmlObj.SSPURL = _globalSettings.SspUrl
            htmlObj.Code = code
            htmlObj.HtmlTemplateFileName = AlertManager.ALERT_PASSWORD_RESET_TEMPLATE

            ' SendAlert absorbs send failures, so event 1979 is recorded after this call either
            ' way. The entry names the user and the address but not the code.
            SendAlert(htmlObj)

            ' Add event log entry for alert
            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A password reset code was sent to {0} using the email address: {1}", user, reciepientEmailAddress), EventLogEntryType.Information, 1979, user.AccountSid)
         Catch ex As Exception
            _log.AddText(String.Format("Unable to create HTML Alert object: {0}", ex), True, "SendPasswordResetAlert")
         End Try
      Else
         _log.AddText("Is not an Fenrirex Authentication Server. Alert not sent.", True, "SendPasswordResetAlert")
      End If

      _log.AddLineBlank()
   End Sub

   ''' <summary>
   ''' Sends the per-user alert for a breached, shared, expiring or dormant password finding to the
   ''' user, the manager, or both. Administrators are covered by the separate aggregated method that
   ''' follows. daysToExpire defaults to 0 and is copied into both copies whatever the alert type,
   ''' so callers pass it only where it means something.
   ''' </summary>
   Public Sub SendUserManagerBreachSharedExpiringDormantAlert(user As User, alertType As AlertManager.AlertType, Optional daysToExpire As Integer = 0)
      _log.AddHeader1("SendUserManagerBreachSharedExpiringDormantAlert")
      _log.AddText("Received                         user: " & user.ToString(), True, "SendUserManagerBreachSharedExpiringDormantAlert")
      _log.AddText("                            alertType: " & alertType.ToString(), True, "SendUserManagerBreachSharedExpiringDormantAlert")

      If Common.IsAuthenticationServer() Then
         ' Both flags start False and action starts at its enum default. An alert type without a
         ' Case below, such as BlankPassword, therefore ends up in the "not configured" branch.
         Dim alertUser As Boolean
         Dim alertToManager As Boolean
         Dim action As AccountAction
         ' Each type reads its own settings property for recipients and its own configured account
         ' action. ExpiringPassword has no configured action and always reports
         ' AccountAction.None.
         Select Case alertType
            Case AlertManager.AlertType.BreachedPassword
               alertUser = _globalSettings.AlertBreachPassword.HasFlag(SendAlertTo.User)
               alertToManager = _globalSettings.AlertBreachPassword.HasFlag(SendAlertTo.Manager)
               action = _globalSettings.AccountBreachedPasswordAction

            Case AlertManager.AlertType.SharedPassword
               alertUser = _globalSettings.AlertSharedPassword.HasFlag(SendAlertTo.User)
               alertToManager = _globalSettings.AlertSharedPassword.HasFlag(SendAlertTo.Manager)
               action = _globalSettings.AccountSharedPasswordAction

            Case AlertManager.AlertType.ExpiringPassword
               alertUser = _globalSettings.AlertAdPasswordExpires.HasFlag(SendAlertTo.User)
               alertToManager = _globalSettings.AlertAdPasswordExpires.HasFlag(SendAlertTo.Manager)
               action = AccountAction.None

            Case AlertManager.AlertType.DormantAd
               alertUser = _globalSettings.AlertAdDormant.HasFlag(SendAlertTo.User)
               alertToManager = _globalSettings.AlertAdDormant.HasFlag(SendAlertTo.Manager)
               action = _globalSettings.AccountAdDormantAction

            Case AlertManager.AlertType.DormantMfa
               alertUser = _globalSettings.AlertMfaDormant.HasFlag(SendAlertTo.User)
               alertToManager = _globalSettings.AlertMfaDormant.HasFlag(SendAlertTo.Manager)
               action = _globalSettings.AccountMfaDormantAction

         End Select

         _log.AddText(String.Format("alertUser: {0}", alertUser), True, "SendUserManagerBreachSharedExpiringDormantAlert")
         _log.AddText(String.Format("alertManager: {0}", alertToManager), True, "SendUserManagerBreachSharedExpiringDormantAlert")

         ' For example, an AlertAdDormant setting of Manager alone gives alertUser False and
         ' alertToManager True for a DormantAd call, so only the manager block below runs.
         If alertUser OrElse alertToManager Then
            ' send alert to user
            If alertUser Then
               If String.IsNullOrEmpty(user.MailAddress) Then
                  _log.AddText(String.Format("No email address was found for the user account: {0}", user), True, "SendUserManagerBreachSharedExpiringDormantAlert")
               Else
                  _log.AddText(String.Format("Sending Breach / Shared / Expiring / Dormant Alert to User: {0}", user), True, "SendUserManagerBreachSharedExpiringDormantAlert")
                  Try
                     Dim altUser As New Messages.HtmlAlertUserAndManagerBreachSharedExpiringDormant()
                     altUser.FirstName = user.FirstName
                     altUser.LastName = user.LastName
                     altUser.EmailAddressTo = user.MailAddress

                     ' The user copy gets SSPURL only when SspAllowResetAdPassword is set. The
                     ' manager copy never gets it.
                     If _globalSettings.SspAllowResetAdPassword Then
                        altUser.SSPURL = _globalSettings.SspUrl
                     End If

                     altUser.Type = alertType
                     altUser.PasswordNeverExpires = user.PasswordNeverExpiresAD
                     altUser.DaysToExpire = daysToExpire
                     altUser.HtmlTemplateFileName = AlertManager.ALERT_USER_BREACH_SHARED_EXPIRING_DORMANT_TEMPLATE
                     altUser.Action = action
                     ' DormantDays is set only for the two dormant types, from the matching
                     ' threshold setting. For the other types it keeps the message default, which
                     ' is still written into the event details.
                     Select Case alertType
                        Case AlertManager.AlertType.DormantAd
                           altUser.DormantDays = _globalSettings.AlertDormantAdDays

                        Case AlertManager.AlertType.DormantMfa
                           altUser.DormantDays = _globalSettings.AlertDormantMfaDays

                     End Select
                     SendAlert(altUser)

                     ' Add event log entry for alert
                     Dim alertDetails As New StringBuilder()
                     alertDetails.AppendLine("Alert details:")
                     alertDetails.AppendLine(String.Format("Type: {0}", altUser.Type))
                     alertDetails.AppendLine(String.Format("PasswordNeverExpires: {0}", altUser.PasswordNeverExpires))
                     alertDetails.AppendLine(String.Format("DaysToExpire: {0}", altUser.DaysToExpire))
                     alertDetails.AppendLine(String.Format("DormantDays: {0}", altUser.DormantDays))
                     alertDetails.AppendLine(String.Format("Action: {0}", altUser.Action))
                     ' Event ids 1986 and 1989 mark the user and manager copies of this alert.
                     EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("An alert was sent to {0} using the email address: {1}{2}{3}{4}", user, altUser.EmailAddressTo, vbCrLf, vbCrLf, alertDetails), EventLogEntryType.Information, 1986, user.AccountSid)
                  Catch ex As Exception
                     _log.AddText(String.Format("Unable to create HTML Alert object: {0}", ex), True, "SendUserManagerBreachSharedExpiringDormantAlert")
                  End Try

               End If
            End If

            ' send alert to manager
            If alertToManager Then
               ' An empty result, for example when the user has no ManagerDn, skips the manager
               ' copy after a log line.
               Dim managerEmailAddress As String = GetManagerMailAddress(user)

               If String.IsNullOrEmpty(managerEmailAddress) Then
                  _log.AddText(String.Format("No email address was found for the manager account DN: {0}", user.ManagerDn), True, "SendUserManagerBreachSharedExpiringDormantAlert")
               Else
                  _log.AddText(String.Format("Sending Breached / Shared / Expiring / Dormant Alert to Manager: {0}", user.ManagerDn), True, "SendUserManagerBreachSharedExpiringDormantAlert")
                  Try
                     Dim altManager As New Messages.HtmlAlertUserAndManagerBreachSharedExpiringDormant()
                     altManager.FirstName = user.FirstName
                     altManager.LastName = user.LastName
                     altManager.EmailAddressTo = managerEmailAddress
                     altManager.Type = alertType
                     altManager.PasswordNeverExpires = user.PasswordNeverExpiresAD
                     altManager.DaysToExpire = daysToExpire
                     altManager.HtmlTemplateFileName = AlertManager.ALERT_MANAGER_BREACH_SHARED_EXPIRING_DORMANT_TEMPLATE
                     altManager.Action = action
                     ' Uses the same dormant threshold selection as the user copy, so both
                     ' recipients see the same number of days.
                     Select Case alertType
                        Case AlertManager.AlertType.DormantAd
                           altManager.DormantDays = _globalSettings.AlertDormantAdDays

                        Case AlertManager.AlertType.DormantMfa
                           altManager.DormantDays = _globalSettings.AlertDormantMfaDays

                     End Select
                     SendAlert(altManager)

                     ' Add event log entry for alert
                     Dim alertDetails As New StringBuilder()
                     alertDetails.AppendLine("Alert details:")
                     alertDetails.AppendLine(String.Format("Type: {0}", altManager.Type))
                     alertDetails.AppendLine(String.Format("PasswordNeverExpires: {0}", altManager.PasswordNeverExpires))
                     alertDetails.AppendLine(String.Format("DaysToExpire: {0}", altManager.DaysToExpire))
                     alertDetails.AppendLine(String.Format("DormantDays: {0}", altManager.DormantDays))
                     alertDetails.AppendLine(String.Format("Action: {0}", altManager.Action))
                     EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("An alert was sent to the manager of {0} using the email address: {1}{2}{3}{4}", user, altManager.EmailAddressTo, vbCrLf, vbCrLf, alertDetails), EventLogEntryType.Information, 1989, user.AccountSid)
                  Catch ex As Exception
                     _log.AddText(String.Format("Unable to create HTML Alert object: {0}", ex), True, "SendUserManagerBreachSharedExpiringDormantAlert")
                  End Try

               End If
            End If
         Else
            _log.AddText("Alert recipient not configured.", True, "SendUserManagerBreachSharedExpiringDormantAlert")
         End If
      Else
         _log.AddText("Is not an Fenrirex Authentication Server. Alert not sent.", True, "SendUserManagerBreachSharedExpiringDormantAlert")
      End If

      _log.AddLineBlank()
   End Sub

   ''' <summary>
   ''' Sends one aggregated alert to every administrator, listing the affected accounts of a domain,
   ''' when the alert type's setting includes the Administrators flag. An empty accountDetails list
   ''' ends the call before the server check or any settings are read.
   ''' </summary>
   Public Sub SendAdministratorBreachSharedExpiringDormantAlert(accountDetails As List(Of String), domainName As String, alertType As AlertManager.AlertType)
      _log.AddHeader1("SendAdministratorBreachSharedExpiringDormantAlert")
      _log.AddText("Received         accountDetails count: " & accountDetails.Count, True, "SendAdministratorBreachSharedExpiringDormantAlert")
      _log.AddText("                           domainName: " & domainName, True, "SendAdministratorBreachSharedExpiringDormantAlert")
      _log.AddText("                            alertType: " & alertType.ToString(), True, "SendAdministratorBreachSharedExpiringDormantAlert")

      If accountDetails.Count > 0 Then
         If Common.IsAuthenticationServer() Then
            Dim alertAdmin As Boolean
            Dim action As AccountAction
            ' The recipient flag and action come from the same settings properties as the user and
            ' manager method, testing only the Administrators bit here. BlankPassword again
            ' matches no Case and leaves alertAdmin False.
            Select Case alertType
               Case AlertManager.AlertType.BreachedPassword
                  alertAdmin = _globalSettings.AlertBreachPassword.HasFlag(SendAlertTo.Administrators)
                  action = _globalSettings.AccountBreachedPasswordAction

               Case AlertManager.AlertType.SharedPassword
                  alertAdmin = _globalSettings.AlertSharedPassword.HasFlag(SendAlertTo.Administrators)
                  action = _globalSettings.AccountSharedPasswordAction

               Case AlertManager.AlertType.DormantAd
                  alertAdmin = _globalSettings.AlertAdDormant.HasFlag(SendAlertTo.Administrators)
                  action = _globalSettings.AccountAdDormantAction

               Case AlertManager.AlertType.DormantMfa
                  alertAdmin = _globalSettings.AlertMfaDormant.HasFlag(SendAlertTo.Administrators)
                  action = _globalSettings.AccountMfaDormantAction

               Case AlertManager.AlertType.ExpiringPassword
                  alertAdmin = _globalSettings.AlertAdPasswordExpires.HasFlag(SendAlertTo.Administrators)
                  action = AccountAction.None

            End Select

            _log.AddText(String.Format("alertAdmin: {0}", alertAdmin), True, "SendAdministratorBreachSharedExpiringDormantAlert")
            ' The Sort below reorders the caller's own list in place with the default string
            ' comparer. The caller sees the sorted order after this method returns, even if no
            ' email is sent afterwards.
            If alertAdmin Then
               ' sort accounts
               accountDetails.Sort()

               ' load administrator mail addresses
               If _adminEmailAddresses Is Nothing OrElse _adminEmailAddresses.Count = 0 Then
                  LoadAdministratorMailAddresses()
               End If

               If _adminEmailAddresses.Count = 0 Then
                  _log.AddText("No email addressed were found for any Fenrirex Administrator accounts. Unable to send email to any administrators.", True, "SendAdministratorBreachSharedExpiringDormantAlert")
               Else
                  _log.AddText("Sending Breach / Shared / Dormant Alert to Administrators", True, "SendAdministratorBreachSharedExpiringDormantAlert")
                  Try
                     Dim altAdmin As New Messages.HtmlAlertAdministratorBreachSharedExpiringDormant()
                     ' The message receives the sorted list, so accounts appear in that order in
                     ' every administrator's copy.
                     altAdmin.AccountDetails = accountDetails
                     altAdmin.DomainName = domainName
                     altAdmin.HtmlTemplateFileName = AlertManager.ALERT_ADMINISTRATOR_BREACH_SHARED_EXPIRING_DORMANT_TEMPLATE
                     altAdmin.Action = action
                     altAdmin.Type = alertType
                     ' Only the dormant types get a DormantDays value here, taken from the same
                     ' thresholds the per-user alerts use.
                     Select Case alertType
                        Case AlertManager.AlertType.DormantAd
                           altAdmin.DormantDays = _globalSettings.AlertDormantAdDays

                        Case AlertManager.AlertType.DormantMfa
                           altAdmin.DormantDays = _globalSettings.AlertDormantMfaDays

                     End Select

                     ' The same message object is sent to each address with only EmailAddressTo
                     ' changed. SendAlert keeps one failed address from stopping the rest.
                     For Each email As String In _adminEmailAddresses
                        _log.AddText(String.Format("Sending alert to: {0}", email), True, "SendAdministratorBreachSharedExpiringDormantAlert")
                        altAdmin.EmailAddressTo = email
                        SendAlert(altAdmin)
                     Next

                     ' Add event log entry for alert
                     Dim alertDetails As New StringBuilder()
                     alertDetails.AppendLine("Alert details:")
                     alertDetails.AppendLine(String.Format("Type: {0}", altAdmin.Type))
                     alertDetails.AppendLine(String.Format("Action: {0}", altAdmin.Action))
                     alertDetails.AppendLine(String.Format("DomainName: {0}", altAdmin.DomainName))
                     alertDetails.AppendLine(String.Format("AccountDetails Count: {0}", altAdmin.AccountDetails.Count))
                     ' Event 2005 records only the number of affected accounts, not their names,
                     ' and unlike the per-user alerts it passes no account SID.
                     EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("An alert was sent to all administrators using the email address: {0}{1}{2}{3}", String.Join(", ", _adminEmailAddresses), vbCrLf, vbCrLf, alertDetails), EventLogEntryType.Information, 2005)
                  Catch ex As Exception
                     _log.AddText(String.Format("Unable to create HTML Alert object: {0}", ex), True, "SendAdministratorBreachSharedExpiringDormantAlert")
                  End Try

               End If
            Else
               _log.AddText("Alert recipient not configured.", True, "SendAdministratorBreachSharedExpiringDormantAlert")
            End If
         Else
            _log.AddText("Is not an Fenrirex Authentication Server. Alert not sent.", True, "SendAdministratorBreachSharedExpiringDormantAlert")
         End If
      Else
         _log.AddText("No affected accounts provided. Alert not sent.", True, "SendAdministratorBreachSharedExpiringDormantAlert")
      End If

      _log.AddLineBlank()
   End Sub

   ''' <summary>
   ''' Sends a licence message to all administrators when AlertLicenceEvents includes the
   ''' Administrators flag. The message text and entry type come from the caller and go into the
   ''' email unchanged. There is no user or manager path.
   ''' </summary>
   Public Sub SendLicenceAlert(message As String, type As System.Diagnostics.EventLogEntryType)
      _log.AddHeader1("SendLicenceAlert")
      _log.AddText("Received                      message: " & message, True, "SendLicenceAlert")
      _log.AddText("Received                         type: " & type.ToString(), True, "SendLicenceAlert")

      If Common.IsAuthenticationServer() Then

         If _globalSettings.AlertLicenceEvents.HasFlag(SendAlertTo.Administrators) Then

            ' load administrator mail addresses
            If _adminEmailAddresses Is Nothing OrElse _adminEmailAddresses.Count = 0 Then
               ' Reuses the cached administrator list if an earlier alert on this instance already
               ' loaded it.
               LoadAdministratorMailAddresses()
            End If

            If _adminEmailAddresses.Count = 0 Then
               _log.AddText("No email addressed were found for any Fenrirex Administrator accounts. Unable to send email to any administrators.", True, "SendLicenceAlert")
            Else
               _log.AddText("Sending Expiring Alert to Administrators", True, "SendLicenceAlert")
               Try
                  Dim altAdmin As New Messages.HtmlAlertLicence()
                  altAdmin.HtmlTemplateFileName = AlertManager.ALERT_LICENCE_TEMPLATE

                  For Each email As String In _adminEmailAddresses
                     _log.AddText(String.Format("Sending alert to: {0}", email), True, "SendLicenceAlert")

                     ' All four properties are reassigned on each pass, but only EmailAddressTo
                     ' differs. ServerName is looked up again through GetComputerFQDN for every
                     ' recipient.
                     altAdmin.EmailAddressTo = email
                     altAdmin.Message = message
                     altAdmin.Type = type
                     altAdmin.ServerName = ActiveDirectoryTools.GetComputerFQDN()

                     SendAlert(altAdmin)
                  Next

                  ' Add event log entry for alert
                  Dim alertDetails As New StringBuilder()
                  alertDetails.AppendLine("Alert details:")
                  alertDetails.AppendLine(String.Format("Type: {0}", altAdmin.Type))
                  alertDetails.AppendLine(String.Format("ServerName: {0}", altAdmin.ServerName))
                  alertDetails.AppendLine(String.Format("Message: {0}", altAdmin.Message))
                  ' The details are read from the reused object after the loop, so they show the
                  ' last pass's values, which match those of every pass.
                  EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A licence alert was sent to all administrators using the email address: {0}{1}{2}{3}", String.Join(", ", _adminEmailAddresses), vbCrLf, vbCrLf, alertDetails), EventLogEntryType.Information, 2001)
               Catch ex As Exception
                  _log.AddText(String.Format("Unable to create HTML Alert object: {0}", ex), True, "SendLicenceAlert")
               End Try

            End If
         Else
            _log.AddText("Alert recipient not configured.", True, "SendLicenceAlert")
         End If
      Else
         _log.AddText("Is not an Fenrirex Authentication Server. Alert not sent.", True, "SendLicenceAlert")
      End If

      _log.AddLineBlank()
   End Sub

#End Region

#Region "Private Methods"

   ''' <summary>
   ''' Looks up the manager's mail attribute by binding to the manager's DN on the current global
   ''' catalog server with ServerBind and Nothing for the user name and password, which makes
   ''' DirectoryEntry use the current security context. It returns String.Empty when there is no
   ''' ManagerDn or no mail value. Directory errors are not caught in this function.
   ''' </summary>
   Private Function GetManagerMailAddress(user As User) As String
      _log.AddHeader2("GetManagerMailAddress")
      _log.AddText("Received                         user: " & user.ToString(), True, "GetManagerMailAddress")

      Dim managerMailAddress As String = String.Empty

      If String.IsNullOrEmpty(user.ManagerDn) Then
         _log.AddText(String.Format("No manager was found for the account: {0}", user), True, "GetManagerMailAddress")
      Else
         ' The DirectoryEntry is disposed by the Using block as soon as the mail and UPN values
         ' have been read.
         Using manaDe As New DirectoryEntry(String.Format("GC://{0}/{1}", _domainControllerManager.CurrentGCName, user.ManagerDn), Nothing, Nothing, AuthenticationTypes.ServerBind)
            ' if no mail property was found, do not look up by Upn as this will only target a secondary account
            If manaDe.Properties.Item("mail").Value = Nothing Then
               _log.AddText(String.Format("No email address was found for the manager UPN: {0}", manaDe.Properties.Item("userPrincipalName").Value), True, "GetManagerMailAddress")
            Else
               ' A mail value that is present but empty leaves managerMailAddress empty, and
               ' callers treat that the same as having no address.
               managerMailAddress = manaDe.Properties.Item("mail").Value.ToString()
               If String.IsNullOrEmpty(managerMailAddress) Then
                  _log.AddText(String.Format("No email address was found for the manager UPN: {0}", manaDe.Properties.Item("userPrincipalName").Value), True, "GetManagerMailAddress")
               End If
            End If
         End Using

      End If

      ' Logs the resolved address; an empty result appears as "Returning " with nothing after it.
      _log.AddText(String.Format("Returning {0}", managerMailAddress), True, "GetManagerMailAddress")
      _log.AddLineBlank()

      Return managerMailAddress
   End Function

   ''' <summary>
   ''' Reads administrator addresses from the Administrators role only when the cache is Nothing. A
   ''' list that is already present, even an empty one, is kept as it is, and the method still logs
   ''' its count. Callers check Count themselves afterwards.
   ''' </summary>
   Private Sub LoadAdministratorMailAddresses()
      _log.AddHeader2("LoadAdministratorMailAddresses")
      Dim administratorsRole As New Role(Roles.Administrators)
      If _adminEmailAddresses Is Nothing Then
         _adminEmailAddresses = administratorsRole.GetEmailAddresses()
      End If

      _log.AddText(String.Format("Found {0} Administrator Email Addresses.", _adminEmailAddresses.Count), True, "LoadAdministratorMailAddresses")
      _log.AddLineBlank()
   End Sub

   ''' <summary>
   ''' Single path to the mail sender for every alert. It logs the message type name without the
   ''' Fenrirex.Core.Messages prefix. Any exception is recorded as Error event 3538 with only its
   ''' message text and in full in the log file, then swallowed so that callers and administrator
   ''' loops carry on.
   ''' </summary>
   Private Sub SendAlert(htmlAlertObject As Messages.AbstractHtmlMessage)
      Try
         _log.AddText(String.Format("Calling SendHTMLAlert with message type: {0}", htmlAlertObject.GetType().ToString().Replace("Fenrirex.Core.Messages.", "")), True, "SendAlert")
         _message.SendHtmlMessage(htmlAlertObject)
      Catch ex As Exception
         EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Error sending alert: {0}", ex.Message), EventLogEntryType.Error, 3538)
         _log.AddText(String.Format("Error sending alert: {0}", ex), True, "SendAlert")
      End Try

   End Sub

#End Region

End Class
