Imports System.Net.Mail

''' <summary>
''' Functions relating to delivery of messages via SMS and Email
''' </summary>
Public Class Message

    Private Const LogfileName As String = "FenrirexCore-{0}.log"

Private _log As Logfile

Private _sendTo As String
    Private _subject As String
    Private _body As String
    Private _deliveryMethod As DeliveryMethods
    Private _registry As Registry
    Private _programFolder As String

    Public Sub New()
        _log = Singleton.Instance.GetLogfile(LogfileName, False)

        _registry = New Registry()
    End Sub

    Public Property SendTo() As String
        Get
            Return _sendTo
        End Get
        Set(value As String)
            _sendTo = value
        End Set
    End Property

    Public Property Subject() As String
        Get
            Return _subject
        End Get
        Set(value As String)
            _subject = value
        End Set
    End Property

    Public Property Body() As String
        Get
            Return _body
        End Get
        Set(value As String)
            _body = value
        End Set
    End Property

    Public Property DeliveryMethod() As DeliveryMethods
        Get
            Return _deliveryMethod
        End Get
        Set(value As DeliveryMethods)
            _deliveryMethod = value
        End Set
    End Property

    ''' <summary>
    ''' Takes a user and attempts to send them any pre-send tokens queued for them.
    ''' </summary>
    ''' <param name="user">The user.</param>
    Public Sub SendToken(user As User)
        ' A user with several libraries enabled gets one send per qualifying library, in the
        ' order PinGrid, PinPhrase, PinPass.
        If user Is Nothing Then
            Throw New ArgumentNullException("user")
        End If

        If user.Exists = False Then
            Throw New ApplicationException("Unable to send a token as the specified user account does not exist.")
        End If

        ' Precedence makes each flag test "(APL And flag) = flag" before the Boolean And is
        ' applied. VB's And does not short-circuit, so every operand is evaluated.
        If (user.APL And ApplicationProviderLibraries.PinGrid) = ApplicationProviderLibraries.PinGrid And user.PinGridEnable2FA And (user.PinGridQueueType = QueueOptions.PreSend Or user.PinGridQueueType = QueueOptions.RealTime) Then
            Me.SendToken(user, ApplicationProviderLibraries.PinGrid)
        End If

        If (user.APL And ApplicationProviderLibraries.PinPhrase) = ApplicationProviderLibraries.PinPhrase And user.PinPhraseEnable2FA And (user.PinPhraseQueueType = QueueOptions.PreSend Or user.PinPhraseQueueType = QueueOptions.RealTime) Then
            Me.SendToken(user, ApplicationProviderLibraries.PinPhrase)
        End If

        ' Unlike PinGrid and PinPhrase, PinPass has no Enable2FA check. Only the library flag
        ' and the queue type decide whether it is sent.
        If (user.APL And ApplicationProviderLibraries.PinPass) = ApplicationProviderLibraries.PinPass And (user.PinPassQueueType = QueueOptions.PreSend Or user.PinPassQueueType = QueueOptions.RealTime) Then
            Me.SendToken(user, ApplicationProviderLibraries.PinPass)
        End If
    End Sub

    ''' <summary>
    ''' Sends a token from the user's buffer via their delivery method.
    ''' </summary>
    ''' <param name="user">The user object.</param>
    ''' <param name="authenticationTechnology">The authentication technology.</param>
    Public Sub SendToken(user As User, authenticationTechnology As ApplicationProviderLibraries)
        ' Shared across the three cases. Only one case runs per call, so a value never carries
        ' over between libraries.
        Dim pgToken As String() = Nothing
        Dim gs As GlobalSettings = Singleton.Instance().GetGlobalSettings()
        Dim authenticator As Authenticate = New Authenticate(_log, gs)

        Select Case authenticationTechnology
            Case ApplicationProviderLibraries.PinGrid
                ' PreSend takes tokens from the user's stored buffer and stores the buffer
                ' that comes back. RealTime hands the whole send to Send2FARealTimeToken.
                If user.PinGridQueueType = QueueOptions.PreSend Then
                    Select Case user.PinGridDelivery
                        Case DeliveryMethods.SMS
                            ' Only SMS passes the user's SMS retry queue; email passes Nothing
                            ' in that position.
                            pgToken = authenticator.SendPresendToken(ApplicationProviderLibraries.PinGrid, user.PinGridTokenBuffer, user.PinGridLastLogins, 1, user.PinGridMatrixNumberOfSquares, user.GetDeliverySeed(DeliveryMethods.SMS), user.SMSRetryQueue, DeliveryMethods.SMS, user.MobileNumber, Nothing, _log)

                        Case DeliveryMethods.Email
                            pgToken = authenticator.SendPresendToken(ApplicationProviderLibraries.PinGrid, user.PinGridTokenBuffer, user.PinGridLastLogins, 1, user.PinGridMatrixNumberOfSquares, user.GetDeliverySeed(DeliveryMethods.Email), Nothing, DeliveryMethods.Email, user.MailAddress, Nothing, _log)

                    End Select

                    ' The buffer is replaced only when a result comes back. A Nothing result
                    ' leaves the stored buffer unchanged. So does a delivery method other than
                    ' SMS or Email, because pgToken stays Nothing.
                    If pgToken IsNot Nothing Then
                        user.PinGridTokenBuffer = pgToken
                    End If

	ElseIf (user.PinGridQueueType = QueueOptions.RealTime) Then
                    authenticator.Send2FARealTimeToken(user, ApplicationProviderLibraries.PinGrid)

                End If

            Case ApplicationProviderLibraries.PinPhrase
                If user.PinPhraseQueueType = QueueOptions.PreSend Then
                    Select Case user.PinPhraseDelivery
                        Case DeliveryMethods.SMS
                            ' PinPhrase is the only library that passes the user's phrase
                            ' answers.
                            pgToken = authenticator.SendPresendToken(ApplicationProviderLibraries.PinPhrase, user.PinPhraseTokenBuffer, user.PinPhraseLastLogins, 1, user.PinPhraseCodeLength, user.GetDeliverySeed(DeliveryMethods.SMS), user.SMSRetryQueue, DeliveryMethods.SMS, user.MobileNumber, user.PinPhraseAnswers, _log)

                        Case DeliveryMethods.Email
                            pgToken = authenticator.SendPresendToken(ApplicationProviderLibraries.PinPhrase, user.PinPhraseTokenBuffer, user.PinPhraseLastLogins, 1, user.PinPhraseCodeLength, user.GetDeliverySeed(DeliveryMethods.Email), Nothing, DeliveryMethods.Email, user.MailAddress, user.PinPhraseAnswers, _log)

                    End Select

                    If pgToken IsNot Nothing Then
                        user.PinPhraseTokenBuffer = pgToken
                    End If

	ElseIf (user.PinPhraseQueueType = QueueOptions.RealTime) Then
                    authenticator.Send2FARealTimeToken(user, ApplicationProviderLibraries.PinPhrase)

                End If

            Case ApplicationProviderLibraries.PinPass
                If user.PinPassQueueType = QueueOptions.PreSend Then
                    Select Case user.PinPassDelivery
                        Case DeliveryMethods.SMS
                            ' PinPass passes its TokensPerMessage setting where PinGrid and
                            ' PinPhrase always pass 1.
                            pgToken = authenticator.SendPresendToken(ApplicationProviderLibraries.PinPass, user.PinPassTokenBuffer, user.PinPassLastLogins, user.PinPassTokensPerMessage, user.PinPassOTPLength, user.GetDeliverySeed(DeliveryMethods.SMS), user.SMSRetryQueue, DeliveryMethods.SMS, user.MobileNumber, Nothing, _log)

                        Case DeliveryMethods.Email
                            pgToken = authenticator.SendPresendToken(ApplicationProviderLibraries.PinPass, user.PinPassTokenBuffer, user.PinPassLastLogins, user.PinPassTokensPerMessage, user.PinPassOTPLength, user.GetDeliverySeed(DeliveryMethods.Email), Nothing, DeliveryMethods.Email, user.MailAddress, Nothing, _log)

                    End Select

                    If pgToken IsNot Nothing Then
                        user.PinPassTokenBuffer = pgToken
                    End If

	ElseIf (user.PinPassQueueType = QueueOptions.RealTime) Then
		authenticator.Send2FARealTimeToken(user, ApplicationProviderLibraries.PinPass)

	End If

        End Select
    End Sub

    ''' <summary>
    ''' Common method for sending a message to a recipient via the given address.
    ''' </summary>
    ''' <param name="address">The destination address (SMS number, email, phonenumber, etc)</param>
    ''' <param name="subject">Subject (Email only).</param>
    ''' <param name="body">The message content.</param>
    Public Shared Sub SendMessage(address As String, subject As String, body As String)
        ' This shared overload always sends by email. SMS goes through the instance
        ' SendMessage or DeliverSMSMessage.
        Dim newMessage As New Message()
        newMessage.SendTo = address
        newMessage.DeliveryMethod = DeliveryMethods.Email
        newMessage.Subject = subject
        newMessage.Body = body

        newMessage.SendMessage()
        ' Clear is skipped if SendMessage throws. The instance is local, so nothing is left
        ' behind.
        newMessage.Clear()
    End Sub

    ''' <summary>
    ''' Common method for sending a message to a recipient via the given address.
    ''' </summary>
    Public Sub SendMessage()
        ' Recipient, body and delivery method are required, but the subject may be empty.
        If String.IsNullOrEmpty(_sendTo) Then
            Throw New ApplicationException("No recipient details were specified.")
        End If

        If String.IsNullOrEmpty(_body) Then
            Throw New ApplicationException("No message information was specified.")
        End If

        ' Comparing an enum with Nothing compares it with zero, the value of a field that was
        ' never set.
        If DeliveryMethod = Nothing Then
            Throw New ApplicationException("No message delivery method was specified.")
        End If

        Select Case _deliveryMethod
            Case DeliveryMethods.SMS
                If Not DeliverMessage(DeliveryMethods.SMS, _sendTo, "", _body) Then
                    Throw New ApplicationException("The SMS message could not be delivered at this time. Check the Authentication Server event log.")
                End If

            Case DeliveryMethods.Email
                ' The address format is checked only for email. SMS numbers are passed through
                ' as given.
                If (User.IsEmailAddressFormat(_sendTo) = False) Then
                    Throw New ApplicationException("The specified recipient address is not a valid email address.")
                End If

                If Not DeliverMessage(DeliveryMethods.Email, _sendTo, _subject, _body) Then
                    Throw New ApplicationException("The email message could not be delivered at this time. Check the Authentication Server event log.")
                End If

            Case Else
                Throw New ApplicationException("An unsupported delivery method was specified.")

        End Select
End Sub

''' <summary>
''' This reports failure as False instead of throwing. Any exception is logged to the event
''' log and swallowed, including the one SmtpClientSend throws when every server fails. An
''' unrecognised delivery method also returns False.
''' </summary>
Public Function DeliverMessage(deliveryMethod As DeliveryMethods, toAddress As String, emailSubject As String, message As String) As Boolean
Dim result As Boolean
Dim gs As GlobalSettings = Singleton.Instance.GetGlobalSettings()
Dim provider As Sms.SmsProvider

_log.AddText("Determining deliveryMethod", True, "DeliverMessage")
Select Case deliveryMethod
Case DeliveryMethods.Email
	_log.AddText("Deliverying message via EMAIL", True, "DeliverMessage")
	Try
		result = DeliverEmailMessage(gs.SMTPServer1, gs.SMTPPort1, gs.SMTPServer2, gs.SMTPPort2, gs.SMTPEnableSSL, gs.SMTPUseWindowsCredentials, gs.SMTPUsername, gs.SMTPPassword, gs.SMTPFromAddress, toAddress, emailSubject, message, _log)
		_log.AddText($"Message delivered via email: {result}", True, "DeliverMessage")

	Catch ex As Exception
		EventLog.WriteEntry(EventLogs.FenrirexCore, $"Email delivery to {toAddress} failed. {ex.Message}", EventLogEntryType.Warning, 2510)

	End Try

Case DeliveryMethods.SMS
	_log.AddText("Sending SMS message", True, "DeliverMessage")

	Try
		provider = New Sms.SmsProvider()
		' Only the first configured SMS provider is used, with no fallback. An
		' empty provider list throws here and ends as False.
		provider.Load(gs.SMSProviders(0))
		provider.DefaultInternationalDialingCode = gs.SMSDefaultCountryCode
		Dim number = provider.ParseNumber(toAddress)
		provider.SendSMS(number, message)
		_log.AddText("SMS Provider Error Code: " & provider.ErrorCode, True, "DeliverMessage")
		' An ErrorCode of zero is the only outcome treated as delivered.
		If (provider.ErrorCode = 0) Then
			EventLog.WriteEntry(EventLogs.FenrirexCore, $"SMS successfully delivered to {number} via provider {provider.ProviderName}{vbCrLf}SMS Provider response: {provider.ErrorMessage}", EventLogEntryType.Information, 1516)
			result = True

		Else
			_log.AddText($"Error sending SMS message ({provider.ErrorCode}). {provider.ErrorMessage}", True, "DeliverMessage")
			EventLog.WriteEntry(EventLogs.FenrirexCore, $"SMS delivery to {number} failed using provider {provider.ProviderName} ({provider.ErrorCode}). {provider.ErrorMessage}", EventLogEntryType.Warning, 2511)
			result = False

		End If

		_log.AddText($"Message delivered via SMS: {result}", True, "DeliverMessage")

	Catch ex As Exception
		_log.AddText($"An unknown error occurred sending SMS message: {ex}", True, "DeliverMessage")
		EventLog.WriteEntry(EventLogs.FenrirexCore, $"An unexpected error occured sending SMS message. {ex.Message}", EventLogEntryType.Error, 2511)

	End Try

End Select

Return result

End Function

''' <summary>
''' Clears the message.
''' </summary>
Public Sub Clear()
_sendTo = String.Empty
_subject = String.Empty
_body = String.Empty
_deliveryMethod = DeliveryMethods.None
End Sub

''' <summary>
''' Delivers an SMS message to a specified address
''' </summary>
''' <param name="mobileNumber">Number to which the SMS should be delivered</param>
''' <param name="message">SMS message against the user</param>
''' <param name="log">Log File Path</param>
''' <returns>
''' Boolean value indicating whether the SMS has been delivered successfully
''' </returns>
Public Shared Function DeliverSMSMessage(mobileNumber As String, message As String, Optional log As String = "") As Boolean
' Unlike DeliverMessage, this parses no number, logs nothing and catches nothing, so
' provider exceptions reach the caller.
Dim result As Boolean
Dim gs As GlobalSettings = Singleton.Instance.GetGlobalSettings()
Dim provider As Sms.SmsProvider

provider = New Sms.SmsProvider()
provider.Load(gs.SMSProviders(0))
provider.DefaultInternationalDialingCode = gs.SMSDefaultCountryCode
provider.SendSMS(mobileNumber, message)
If (provider.ErrorCode = 0) Then
result = True

Else
result = False

End If

Return result

End Function

''' <summary>
''' Delivers an email message to the specified destination.
''' </summary>
''' <param name="SMTPServer1">Primary SMTP server</param>
''' <param name="SMTPPort1">Primary SMTP server port</param>
''' <param name="SMTPServer2">Secondary SMTP server</param>
''' <param name="SMTPPort2">Secondary SMTP server for failover</param>
''' <param name="SMTPEnableSSL">SMTP SSL enable/disable</param>
''' <param name="SMTPUseWindowsCredentials">Indicates if Windows credentials are to be used.</param>
''' <param name="SMTPUsername">SMTP account username when <paramref name="SMTPUseWindowsCredentials"/> is false.</param>
''' <param name="SMTPPassword">SMTP account password when <paramref name="SMTPUseWindowsCredentials"/> is false.</param>
''' <param name="SMTPFromAddress">From address to be used when sending email</param>
''' <param name="mailAddress">Destination mail address</param>
''' <param name="emailSubject">Subject of the mail being sent</param>
''' <param name="message">Body of the mail being sent</param>
''' <param name="log">Log file</param>
''' <returns>If the Send is successful then flag is set to true</returns>
Public Shared Function DeliverEmailMessage(ByVal SMTPServer1 As String, ByVal SMTPPort1 As String, ByVal SMTPServer2 As String, ByVal SMTPPort2 As String, ByVal SMTPEnableSSL As Boolean, ByVal SMTPUseWindowsCredentials As Boolean, ByVal SMTPUsername As String, ByVal SMTPPassword As String, ByVal SMTPFromAddress As String, ByVal mailAddress As String, ByVal emailSubject As String, ByVal message As String, ByVal log As Logfile) As Boolean

log.AddText("Creating Mail message", True, "DeliverEmailMessage")
Dim mm As New MailMessage(SMTPFromAddress, mailAddress)

log.AddText("Mail message created. Applying properties.", True, "DeliverEmailMessage")
' The check is case-sensitive and allows no leading whitespace. A body starting with
' "<HTML>" or " <html>" is sent as plain text.
If message.StartsWith("<html>") OrElse message.StartsWith("<!doctype html>") Then
mm.IsBodyHtml = True
Else
mm.IsBodyHtml = False
End If

mm.Subject = emailSubject
mm.Body = message

' Assigning to the function name sets the return value. Exceptions from SmtpClientSend
' are not caught here.
DeliverEmailMessage = SmtpClientSend(SMTPServer1, SMTPPort1, SMTPServer2, SMTPPort2, SMTPEnableSSL, SMTPUseWindowsCredentials, SMTPUsername, SMTPPassword, mm, log)

log.AddText("DeliverEmailMessage complete.", True, "DeliverEmailMessage")

End Function

''' <summary>
''' Delivers an email HTML message to the specified destination.
''' </summary>
''' <param name="SMTPServer1">Primary SMTP server</param>
''' <param name="SMTPPort1">Primary SMTP server port</param>
''' <param name="SMTPServer2">Secondary SMTP server</param>
''' <param name="SMTPPort2">Secondary SMTP server for failover</param>
''' <param name="SMTPEnableSSL">SMTP SSL enable/disable</param>
''' <param name="SMTPUseWindowsCredentials">Indicates if Windows credentials are to be used.</param>
''' <param name="SMTPUsername">SMTP account username when <paramref name="SMTPUseWindowsCredentials"/> is false.</param>
''' <param name="SMTPPassword">SMTP account password when <paramref name="SMTPUseWindowsCredentials"/> is false.</param>
''' <param name="SMTPFromAddress">From address to be used when sending email</param>
''' <param name="mailAddress">Destination mail address</param>
''' <param name="emailSubject">Subject of the mail being sent</param>
''' <param name="alternateView">Alternate view of the mail being sent</param>
''' <param name="log">Log file</param>
''' <returns>If the Send is successful then flag is set to true</returns>
Public Shared Function DeliverEmailMessage(ByVal SMTPServer1 As String, ByVal SMTPPort1 As String, ByVal SMTPServer2 As String, ByVal SMTPPort2 As String, ByVal SMTPEnableSSL As Boolean, ByVal SMTPUseWindowsCredentials As Boolean, ByVal SMTPUsername As String, ByVal SMTPPassword As String, ByVal SMTPFromAddress As String, ByVal mailAddress As String, ByVal emailSubject As String, ByVal alternateView As AlternateView, ByVal log As Logfile) As Boolean
log.AddText("Creating alternate view based Mail message", True, "DeliverEmailMessage")
Dim mm As New MailMessage(SMTPFromAddress, mailAddress)

log.AddText("Mail message created. Applying properties and alternate view.", True, "DeliverEmailMessage")

' The content is carried only by the alternate view; Body is left empty.
mm.IsBodyHtml = True
mm.Subject = emailSubject
mm.AlternateViews.Add(alternateView)
DeliverEmailMessage = SmtpClientSend(SMTPServer1, SMTPPort1, SMTPServer2, SMTPPort2, SMTPEnableSSL, SMTPUseWindowsCredentials, SMTPUsername, SMTPPassword, mm, log)

log.AddText("DeliverEmailMessage complete.", True, "DeliverEmailMessage")

End Function

''' <summary>
''' Delivers an email message to the specified destination.
''' </summary>
''' <param name="SMTPServer1">Primary SMTP server</param>
''' <param name="SMTPPort1">Primary SMTP server port</param>
''' <param name="SMTPServer2">Secondary SMTP server</param>
''' <param name="SMTPPort2">Secondary SMTP server for failover</param>
''' <param name="SMTPEnableSSL">SMTP SSL enable/disable</param>
''' <param name="SMTPUseWindowsCredentials">Indicates if Windows Credentials are to be used.</param>
''' <param name="SMTPUsername">SMTP account username when <paramref name="SMTPUseWindowsCredentials"/> is false.</param>
''' <param name="SMTPPassword">SMTP account password when <paramref name="SMTPUseWindowsCredentials"/> is false.</param>
''' <param name="mailMessage">MailMessage object to be sent</param>
''' <param name="log">Log file</param>
''' <returns>If the Send is successful then flag is set to true</returns>
Private Shared Function SmtpClientSend(SMTPServer1 As String, SMTPPort1 As String, SMTPServer2 As String, SMTPPort2 As String, SMTPEnableSSL As Boolean, SMTPUseWindowsCredentials As Boolean, SMTPUsername As String, SMTPPassword As String, mailMessage As MailMessage, log As Logfile) As Boolean

log.AddText("Creating SmtpClient", True, "SmtpClientSend")
log.AddText($"Using SMTP server {SMTPServer1}:{SMTPPort1}", True, "SmtpClientSend")
' CInt runs outside the Try. A port that is empty or not numeric throws before any
' send is attempted.
Dim smtpClient As New SmtpClient(SMTPServer1, CInt(SMTPPort1))
smtpClient.DeliveryMethod = SmtpDeliveryMethod.Network
smtpClient.EnableSsl = SMTPEnableSSL
' Setting UseDefaultCredentials replaces Credentials. Manual credentials must
' therefore be assigned after it. With no username, the client sends without
' credentials.
smtpClient.UseDefaultCredentials = SMTPUseWindowsCredentials

If (SMTPUseWindowsCredentials = False) And (Not String.IsNullOrEmpty(SMTPUsername)) Then
log.AddText("Using manually provided credentials", True, "SmtpClientSend")
Dim nc As New Net.NetworkCredential(SMTPUsername, SMTPPassword)
smtpClient.Credentials = nc
End If

Try
log.AddText("Attempting to send Email using primary SMTP server.", True, "SmtpClientSend")
smtpClient.Send(mailMessage)
log.AddText("Primary email send successful.", True, "SmtpClientSend")
' On success the message is disposed here. On failure it must stay usable for the
' retry on the secondary server.
mailMessage.Dispose()
SmtpClientSend = True
Catch ex As Exception
EventLog.WriteEntry(EventLogs.FenrirexCore, $"Failed to send email to ""{mailMessage.To}"" via Primary SMTP server {SMTPServer1}.{vbCrLf}{ex.Message}", EventLogEntryType.Warning, 2528)
log.AddText($"Unable to send email via Primary SMTP server {SMTPServer1}. {ex.Message}", True, "SmtpClientSend")

' With no secondary server, the primary failure ends in an exception rather than
' False.
If String.IsNullOrEmpty(SMTPServer2) Then
	log.AddText("No secondary SMTP server configured.", True, "SmtpClientSend")
	Throw New ApplicationException($"Unable to send email via Primary SMTP server {SMTPServer1} and no secondary SMTP server is configured.")
End If

log.AddText($"Using SMTP server {SMTPServer2}:{SMTPPort2}", True, "SmtpClientSend")
' The same client is reused, so the SSL and credential settings apply to the
' secondary server too.
smtpClient.Host = SMTPServer2
smtpClient.Port = CInt(SMTPPort2)
' Only the secondary attempt gets a 15 second timeout. The primary keeps the
' SmtpClient default of 100 seconds.
smtpClient.Timeout = 15000

Try
	log.AddText("Attempting to send Email using secondary SMTP server.", True, "SmtpClientSend")
	smtpClient.Send(mailMessage)
	log.AddText("Secondary email send successful.", True, "SmtpClientSend")
	mailMessage.Dispose()
	SmtpClientSend = True

Catch ex2 As Exception
	EventLog.WriteEntry(EventLogs.FenrirexCore, $"Failed to send email to ""{mailMessage.To}"" via Secondary SMTP server {SMTPServer2}.{vbCrLf}{ex2.Message}", EventLogEntryType.Warning, 2529)
	log.AddText($"Unable to send email via secondary SMTP server {SMTPServer2}. {ex2.Message}", True, "SmtpClientSend")
	' The underlying error text goes only to the event log and the file log. The
	' thrown exception names just the server.
	Throw New ApplicationException($"Unable to send email via secondary SMTP server {SMTPServer2}.")

End Try

Finally
' This runs on success and on both throwing paths.
log.AddText("SmtpClientSend complete.", True, "SmtpClientSend")
smtpClient.Dispose()
mailMessage.Dispose()

End Try

End Function

Public Sub SendHtmlMessage(htmlMessage As Messages.AbstractHtmlMessage)
        Dim renderedBody As String

        ' A render failure is logged and treated as an empty body. The message is then
        ' silently not sent and no exception reaches the caller.
        Try
            renderedBody = htmlMessage.RenderHtmlFromTemplate()

        Catch ex As Exception
            _log.AddText($"An exception occured in SendHtmlMessage rendering the html template. Message will not be sent. {ex}", True, "SendHtmlMessage")
            renderedBody = String.Empty

        End Try

        If (String.IsNullOrEmpty(renderedBody) = False) Then
            ' This resolves to the shared overload, which always sends by email through a new
            ' Message. This instance's fields are left untouched, and delivery exceptions
            ' reach the caller.
            SendMessage(htmlMessage.EmailAddressTo, htmlMessage.EmailSubject, renderedBody)
        End If
    End Sub
End Class
