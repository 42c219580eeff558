' Changes one named property on a user account, decides whether a plain HTTP request may go ahead,
' formats key/value pairs as text, and sets up logging. SetSingleUserProperty runs in a fixed
' order. It masks secret values for logging, rejects unauthenticated callers with 401 and checks
' the caller's rights for the property group, answering 403 if they fall short. Only then does it
' convert the text value and assign it, recording the outcome in both the _log file and the
' Windows event log. VerifyNetworkConnection allows HTTPS, loopback or configured addresses and
' otherwise answers 403. Every method here except KeyValuesToString writes to the shared _log
' object that InitialiseLog creates on first use, without checking it first.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports Fenrirex.Core
Imports Fenrirex.PasswordSecurity
Imports System.Net
Imports System.Text

Partial Public Class WSAPI
    Inherits System.Web.Services.WebService

#Region "Constants"
#End Region

#Region "Class Variables"
#End Region

#Region "Web Service Methods - Update User General (Business, Profile)"

    ''' <summary>
    ''' Returns a confirmation string on success and Nothing when the caller is refused; any failure
    ''' while converting or assigning the value surfaces as an ApplicationException. Property names
    ''' match without regard to case because both sides are upper-cased, so "pinpassPIN" and
    ''' "PinPassPIN" select the same branch.
    ''' </summary>
    Private Function SetSingleUserProperty(ByVal user As User, ByVal PropertyName As String, ByVal Value As String) As String

        ' Secret values (PINs and answers) are never written to the logs
        Dim logValue As String = Value
        ' logValue is used in every log and event log message below, including the error ones, so
        ' masking it here keeps the three secret properties out of all of them. A null name skips
        ' masking.
        If PropertyName IsNot Nothing Then
            Select Case PropertyName.ToUpper
                Case "PinGridMIP".ToUpper, "PinPassPIN".ToUpper, "PinPhraseAnswers".ToUpper
                    logValue = "********"
            End Select
        End If

        ' The request is logged before authentication, so refused requests are still recorded.
        _log.AddHeader2("SetSingleUserProperty")
        _log.AddText("Received Values      user.AccountName: " & user.AccountName, True)
        _log.AddText("                         propertyName: " & PropertyName, True)
        _log.AddText("                                value: " & logValue, True)
        _log.AddText("Identity.Name: " & GetCurrentIdentityName(), True)
        _log.AddText(String.Format("Identity.IsAuthenticated: {0}", HttpContext.Current.User.Identity.IsAuthenticated), True)

        '3.   Authentication check
        '     Ensure the connection is authenticated.
        If HttpContext.Current.User.Identity.IsAuthenticated = False Then
            ' Reports the 401 to the client and returns Nothing, so no rights check or change
            ' follows.
            ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
            _log.AddLineBlank()

            Return Nothing
        End If

        '4.   Verify User Rights
        '     Ensure that the connection IS an Administrator or Operator when the property to be updated
        '     is a User Status property (LockedOut, Enabled, MailAddress, ValidFrom, ValidTo)
        '     (EnableRemoteSeed, UserCannotChangePasswordAD, PasswordLastSetAD, PasswordNeverExpiresAD,
        '      PinGridMIPMustChange, PinGridMIPNeverExpires, PinGridRequire2FA, PinGridEnable2FA, PinGridTokenLifespan, PinGridDelivery, PinGridQueueType,
        '      PinPhraseAnswersMustChange, PinPhraseCodeLength, PinPhraseRequire2FA, PinPhraseEnable2FA, PinPhraseTokenLifespan, PinPhraseDelivery, PinPhraseQueueType,
        '      PinPassPINMustChange, PinPassCodeLength, PinPassPINisADpassword, PinPassTokenLifespan, PinPassDelivery, PinPassQueueType, PinPassTokensPerMessage)
        '
        '     Ensure that the connection IS an Administrator or Operator or (if the authenticated connection is a User,
        '     that user is trying to change their own properties) when the property to be updated
        '     is a UserStatusByUser property (MobileNumber, MobilePrivate, PinGridMIP, PinPassPIN, PinPhraseAnswers)
        '
        '     Ensure that the connection IS an Administrator or Operator or Enterprise Domain Controller when the property to be updated
        '     is a UserEdirectoryPass property PasswordLengthAD.
        '
        '     Ensure that the connection IS an Administrator when the property to be updated
        '     is a User Profile property (FirstName, LastName, Description).
        '
        '     The permission to call this method is otherwise denied and a 403 (forbidden) returned.
        Select Case PropertyName.ToUpper
            ' Account status, AD password flags and second-factor settings: only administrators
            ' and operators pass.
            Case "LockedOut".ToUpper, "Enabled".ToUpper, "MailAddress".ToUpper, "ValidFrom".ToUpper, "ValidTo".ToUpper,
                 "EnableRemoteSeed".ToUpper,
                 "PinGridMIPMustChange".ToUpper, "PinGridMIPNeverExpires".ToUpper,
                 "PinGridRequire2FA".ToUpper, "PinGridEnable2FA".ToUpper,
                 "PinGridTokenLifespan".ToUpper, "PinGridDelivery".ToUpper, "PinGridQueueType".ToUpper,
                 "PinPhraseAnswersMustChange".ToUpper, "PinPhraseCodeLength".ToUpper,
                 "PinPhraseRequire2FA".ToUpper, "PinPhraseEnable2FA".ToUpper,
                 "PinPhraseTokenLifespan".ToUpper, "PinPhraseDelivery".ToUpper, "PinPhraseQueueType".ToUpper,
                 "PinPassPINMustChange".ToUpper, "PinPassCodeLength".ToUpper, "PinPassPINisADpassword".ToUpper,
                 "PinPassTokenLifespan".ToUpper, "PinPassDelivery".ToUpper, "PinPassQueueType".ToUpper,
                 "PinPassTokensPerMessage".ToUpper, "UserCannotChangePasswordAD".ToUpper, "PasswordLastSetAD".ToUpper, "PasswordNeverExpiresAD".ToUpper
                If Not AdminOrOperatorRights(False) Then
                    ReturnHTTPStatusCode403("SetSingleUserProperty")
                    Return Nothing
                End If
            Case "MobileNumber".ToUpper, "MobilePrivate".ToUpper,
                 "PinGridMIP".ToUpper, "PinPassPIN".ToUpper, "PinPhraseAnswers".ToUpper
                ' Self-service properties: allowed for administrators or operators, or when
                ' CurrentUserRights accepts the target user's DirectPath, which the comment above
                ' describes as a user changing their own account.
                If Not AdminOrOperatorRights(False) AndAlso Not CurrentUserRights(user.DirectPath) Then
                    ReturnHTTPStatusCode403("SetSingleUserProperty")
                    Return Nothing
                End If
            Case "PasswordLengthAD".ToUpper
                ' PasswordLengthAD additionally accepts callers with Enterprise Domain Controller
                ' rights.
                If Not AdminOrOperatorRights(False) AndAlso Not EnterpriseDomainControllerRights(False) Then
                    ReturnHTTPStatusCode403("SetSingleUserProperty")
                    Return Nothing
                End If
            Case "FirstName".ToUpper, "LastName".ToUpper, "Description".ToUpper
                ' Profile names such as FirstName are stricter than the status group: operators
                ' are refused here.
                If Not AdminRights(False) Then
                    ReturnHTTPStatusCode403("SetSingleUserProperty")
                    Return Nothing
                End If
            ' Names not listed here pass with no rights check; each such name then reaches the
            ' Case Else in the set step and fails with ArgumentException, so every property that
            ' can be set has been checked above.
            Case Else
        End Select

        '5.   Retrieve and log auth username
        '     The username is then logged, but is not used to reference the user
        Dim authUsername As String = GetCurrentIdentityName()
        ' An empty identity name appears as {Anonymous} in the messages below.
        If String.IsNullOrEmpty(authUsername) Then authUsername = "{Anonymous}"
        _log.AddText("Authenticated name: " & authUsername, True)

        '6.   Set Property
        '     Based on PropertyName, convert the value to the correct data type and update the corresponding 
        '     user property. If an error occurs an exception (a .Net error returned to the caller via the SOAP interface)
        '     is triggered.
        Try
            Dim checkPin() As String
            ' Each branch converts the text with CBool, CInt or DateTime.Parse; a bad string such
            ' as "yes" for a Boolean or "abc" for an integer throws, and the Catch below turns it
            ' into an ApplicationException. CBool accepts "True"/"False" and numeric text, where
            ' "0" gives False and any other number True.
            Select Case PropertyName.ToUpper
                ' UserBusiness properties
                Case "FirstName".ToUpper : user.FirstName = Value
                Case "LastName".ToUpper : user.LastName = Value

                    ' UserStatus Properties
                Case "LockedOut".ToUpper : user.LockedOut = CBool(Value)
                Case "Enabled".ToUpper : user.Enabled = CBool(Value)


                    ' UserEdirectoryCred Properties
                Case "UserCannotChangePasswordAD".ToUpper : user.UserCannotChangePasswordAD = CBool(Value)
                Case "PasswordNeverExpiresAD".ToUpper : user.PasswordNeverExpiresAD = CBool(Value)
                Case "PasswordLengthAD".ToUpper
                    ' The length is assigned to the object first; when the account has no stored
                    ' record yet, PsmOnly is set and Create is called.
                    user.PasswordLengthAD = CInt(Value)
                    If Not user.Exists Then
                        user.PsmOnly = True
                        user.Create()
                    End If
                ' DateTime.Parse uses the server's current culture, so day/month order in the text
                ' depends on the server settings.
                Case "PasswordLastSetAD".ToUpper : user.PasswordLastSetAD = DateTime.Parse(Value)

                    ' UserStatusByUser Properties
                Case "MobileNumber".ToUpper : user.MobileNumber = Value
                Case "MobilePrivate".ToUpper
                    ' Setting False is refused with ArgumentException while the global
                    ' RequirePrivateMobile policy is on; True is always accepted. Example: Value
                    ' "False" with the policy on throws before the user object is touched.
                    If Not CBool(Value) AndAlso Singleton.Instance().GetGlobalSettings().RequirePrivateMobile Then
                        Throw New ArgumentException("Unable to set value to False due to policy setting. ", "MobilePrivate")    ' Do not allow the MobilePrivate to be set to 0 if required by the policy
                    Else
                        user.MobilePrivate = CBool(Value)
                    End If

                    ' UserProfile Properties
                Case "MailAddress".ToUpper : user.MailAddress = Value
                Case "ValidFrom".ToUpper : user.ValidFrom = DateTime.Parse(Value)
                Case "ValidTo".ToUpper : user.ValidTo = DateTime.Parse(Value)
                Case "Description".ToUpper : user.Description = Value

                    ' UserAuthpin Properties
                Case "EnableRemoteSeed".ToUpper : user.EnableRemoteSeed = CBool(Value)


                    ' UserGrid properties
                Case "PinGridMIP".ToUpper : user.SetPinGridMIP(Value, False)
                Case "PinGridMIPMustChange".ToUpper : user.PinGridMIPMustChange = CBool(Value)
                Case "PinGridMIPNeverExpires".ToUpper : user.PinGridMIPNeverExpires = CBool(Value)
                Case "PinGridRequire2FA".ToUpper : user.PinGridRequire2FA = CBool(Value)
                Case "PinGridEnable2FA".ToUpper : user.PinGridEnable2FA = CBool(Value)
                ' Lifespan, delivery and queue type values come from CInt, which rounds fractional
                ' text half to even, so "2.5" becomes 2 and "3.5" becomes 4.
                Case "PinGridTokenLifespan".ToUpper : user.PinGridTokenLifespan = CInt(Value)
                Case "PinGridDelivery".ToUpper : user.PinGridDelivery = CInt(Value)
                Case "PinGridQueueType".ToUpper : user.PinGridQueueType = CInt(Value)

                    ' UserPhrase properties
                Case "PinPhraseAnswersMustChange".ToUpper : user.PinPhraseAnswersMustChange = CBool(Value)
                Case "PinPhraseCodeLength".ToUpper : user.PinPhraseCodeLength = CInt(Value)
                Case "PinPhraseRequire2FA".ToUpper : user.PinPhraseRequire2FA = CBool(Value)
                Case "PinPhraseEnable2FA".ToUpper : user.PinPhraseEnable2FA = CBool(Value)
                Case "PinPhraseAnswers".ToUpper
                    ' The text is split by ParseCSV and the resulting answers checked by
                    ' BasicAnswerCheck with 3 as the limit, matching the error message; only a set
                    ' that passes is stored.
                    checkPin = ParseCSV(Value)
                    If PasswordCheck.BasicAnswerCheck(checkPin, 3, _log) Then
                        user.SetPinPhraseAnswers(checkPin, False)
                    Else
                        Throw New ArgumentException("Each PINphrase answer must contain at least 3 characters.", "PinPhraseAnswers")
                    End If

                Case "PinPhraseTokenLifespan".ToUpper : user.PinPhraseTokenLifespan = CInt(Value)
                Case "PinPhraseDelivery".ToUpper : user.PinPhraseDelivery = CInt(Value)
                Case "PinPhraseQueueType".ToUpper : user.PinPhraseQueueType = CInt(Value)


                    ' UserPass properties
                Case "PinPassPIN".ToUpper : user.SetPinPassPIN(Value, False)
                Case "PinPassPINMustChange".ToUpper : user.PinPassPINMustChange = CBool(Value)
                ' The public name PinPassCodeLength maps to the PinPassOTPLength property.
                Case "PinPassCodeLength".ToUpper : user.PinPassOTPLength = CInt(Value)
                Case "PinPassPINisADpassword".ToUpper : user.PinPassPINisADpassword = CBool(Value)
                Case "PinPassTokenLifespan".ToUpper : user.PinPassTokenLifespan = CInt(Value)
                Case "PinPassDelivery".ToUpper : user.PinPassDelivery = CInt(Value)
                Case "PinPassQueueType".ToUpper : user.PinPassQueueType = CInt(Value)
                Case "PinPassTokensPerMessage".ToUpper : user.PinPassTokensPerMessage = CInt(Value)


                Case Else
                    ' Unknown names end here; the ArgumentException is caught below and rethrown
                    ' inside an ApplicationException, so callers see the list of valid names in
                    ' its message.
                    Throw New ArgumentException(String.Format("The requested property {0} is invalid. Valid values include:{1}", PropertyName, vbNewLine) &
                                                "FirstName, LastName, LockedOut, Enabled, MobileNumber, MobilePrivate, MailAddress, ValidFrom, ValidTo, Description, EnableRemoteSeed, " &
                                                "UserCannotChangePasswordAD, PasswordLastSetAD, PasswordNeverExpiresAD, PasswordLengthAD, PinGridMIP, PinGridMIPMustChange, PinGridMIPNeverExpires, PinGridRequire2FA, PinGridEnable2FA, " &
                                                "PinGridTokenLifespan, PinGridDelivery, PinGridQueueType, PinPhraseAnswersMustChange, PinPhraseCodeLength, " &
                                                "PinPhraseRequire2FA, PinPhraseEnable2FA, PinPhraseAnswers, PinPhraseTokenLifespan, PinPhraseDelivery, PinPhraseQueueType, " &
                                                "PinPassPIN, PinPassPINMustChange, PinPassCodeLength, PinPassPINisADpassword, PinPassTokenLifespan, " &
                                                "PinPassDelivery, PinPassQueueType, PinPassTokensPerMessage.", "name")
            End Select
            ' Success is written to the event log with id 1697, using the masked logValue and the
            ' user object's string form to identify the account.
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} changed a property on the user account {1} as follows:{2}Name: {3}{4}Value: {5}", authUsername, user, vbNewLine, PropertyName, vbNewLine, logValue), EventLogEntryType.Information, 1697)
            _log.AddText(String.Format("The requested property ""{0}"" has been updated.", PropertyName), True)
            _log.AddLineBlank()

            ' The same text that was just logged is returned to the caller.
            Return String.Format("The requested property ""{0}"" has been updated.", PropertyName)
        Catch ex As Exception
            ' Any exception from the branches, including the ArgumentExceptions thrown above, is
            ' logged to the file, written to the event log as id 3697, and rethrown as a new
            ' ApplicationException that carries only the message text, not the original exception
            ' object.
            _log.AddText(String.Format("An error occurred while the identity {0} attempted to Save a property to the user account {1}. Name: {2} Value: {3} Error: {4}", _
                                       authUsername, user, PropertyName, logValue, ex.Message), True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred while the identity {0} attempted to Save a property to the user account {1}.{2}Name: {3}{4}Value: {5}{6}Error: {7}", _
                                                                                 authUsername, user, vbNewLine, PropertyName, vbNewLine, logValue, vbNewLine, ex.Message), EventLogEntryType.Error, 3697, user.AccountSid)
            Throw New ApplicationException(String.Format("An error occurred while the identity {0} attempted to Save a property to the user account {1}.{2}Name: {3}{4}Value: {5}{6}Error: {7}", _
                                                         authUsername, user, vbNewLine, PropertyName, vbNewLine, logValue, vbNewLine, ex.Message))
        End Try

    End Function

#End Region

#Region "Network"

    Private Function VerifyNetworkConnection() As Boolean

        'HTTPS connections are always allowed
        If HttpContext.Current.Request.IsSecureConnection Then
            _log.AddText(String.Format("HTTPS connection allowed from IP address: {0}", HttpContext.Current.Request.UserHostAddress), True)
            _log.AddLineBlank()
            Return True

        'HTTP connections are allowed from LocalHost
        ElseIf HttpContext.Current.Request.UserHostAddress = "::1" OrElse HttpContext.Current.Request.UserHostAddress = "127.0.0.1" Then
            _log.AddText("HTTP (non SSL) connection allowed from LocalHost.", True)
            _log.AddLineBlank()
            Return True

        'HTTP connections are allowed from the configured IP addresses
        Else
            For Each allowedIp As String In Common.GetAllowedHttpIpAddresses().Split(","c)
                allowedIp = allowedIp.Trim()
                If Not String.IsNullOrEmpty(allowedIp) Then
                    If IPAddress.TryParse(allowedIp, Nothing) Then
                        ' The match is an exact text comparison with UserHostAddress, so an entry
                        ' has to be written the same way the client address appears.
                        If allowedIp = HttpContext.Current.Request.UserHostAddress Then
                            _log.AddText(String.Format("HTTP (non SSL) connection allowed from IP address: {0}", allowedIp), True)
                            _log.AddLineBlank()
                            Return True
                        End If
                    Else
                        ' An invalid entry is reported, as event id 2544, on each request whose
                        ' loop reaches it before finding a match.
                        _log.AddText(String.Format("Invalid IP address entry for AllowedHttpIpAddresses in registry: {0}", allowedIp), True)
                        EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("Invalid IP address entry for AllowedHttpIpAddresses in registry: {0}", allowedIp), EventLogEntryType.Warning, 2544)
                    End If
                End If
            Next

            ' Reached when no entry matched, including when the list is empty.
            ReturnHTTPStatusCode(403, String.Format("HTTPS is required for the request from IP address: {0}.", HttpContext.Current.Request.UserHostAddress))
            _log.AddLineBlank()
            Return False
        End If

    End Function

#End Region

#Region "Helpers"

    ''' <summary>
    ''' Joins pairs as key:value separated by commas, e.g. {"Name":"x","Count":3} becomes
    ''' "Name:x,Count:3"; an empty dictionary gives an empty string. The order follows the
    ''' dictionary's enumeration.
    ''' </summary>
    Private Function KeyValuesToString(ByVal keyValues As Dictionary(Of String, Object)) As String

        Dim result As New StringBuilder
        For Each keyValue As KeyValuePair(Of String, Object) In keyValues
            ' A comma goes before every pair except the first, so the result has no trailing
            ' separator.
            If result.Length > 0 Then
                result.Append(",")
            End If
            result.Append(keyValue.Key)
            result.Append(":")
            result.Append(keyValue.Value)
        Next
        Return result.ToString()

    End Function

#End Region

#Region "Logging"

    ''' <summary>
    ''' Registers the event source in the Application log if it is missing, then creates _log once;
    ''' later calls reuse the existing _log, since it is only assigned while it is Nothing.
    ''' </summary>
    Private Sub InitialiseLog()

        Try

            'Ensure that the Event Source has been created (done upon install, but for upgrades need to repeat)
            If Not EventLog.SourceExists(EventLogs.FenrirexWebServiceAPI) Then
                ' Creating an event source needs administrative rights on the machine; a failure
                ' here lands in the Catch below.
                EventLog.CreateEventSource(EventLogs.FenrirexWebServiceAPI, "Application")
            End If

            'Initialise _log on first use
            If _log Is Nothing Then
                _log = Singleton.Instance().GetLogfile(LogfileName, False)
                ' The header and folder line are written only when a new _log is created, not on
                ' each call.
                _log.AddHeader1("Fenrirex Web Service API Initialise Log")
                _log.AddText("   LoggingFolder    : " & _log.LogFilePath, True)
                _log.AddLineBlank()
            End If

        Catch ex As Exception
            ' Failures are recorded with event id 3509 and rethrown as an ApplicationException
            ' without the original message, so the event log entry is where the cause appears.
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, "An unexpected error occurred initialising the log files." & vbNewLine & ex.Message, EventLogEntryType.Error, 3509)
            Throw New ApplicationException("Error initialising log.")
        End Try

    End Sub

#End Region

End Class
