' Shared helpers for the core: Windows role checks, registry lookups, day/month/year date strings,
' masking of contact details, structural array comparison and real-time token delivery.
' SendRealTimeToken drives the token flow. It takes the user's buffer for one product and prunes
' it through MessageExistsinBuffer. It checks the hourly SMS quota with TokenSendLimitAvailable,
' starts PerformMessageDelivery on a background task, records the token with AddTokentoBuffer and
' saves the user. The token buffers and the SMS retry queue live on the User object and are
' rewritten through ByRef parameters or reassignment, so the order of those calls decides what is
' kept. GetProgramFolder supplies a base path ending in a separator, and file names are appended
' to it directly.
Option Explicit On

Imports Microsoft.Win32
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports Fenrirex.Core.Sms
Imports Newtonsoft.Json
Imports System.Text
Imports System.Net.Mail
Imports System.Web
Imports System.Net
Imports Fenrirex.PinPass
Imports System.Diagnostics.CodeAnalysis
Imports System.Threading.Tasks

Public Class Common

  Public Const FenrirexIconUrl As String = "https://download.example/appicons/fenrirex.png"
  Public Const OutlookWebAccessIconUrl As String = "https://download.example/appicons/exchange-owa.png"

  ''' <summary>
  ''' Reports whether the current Windows identity is in the built-in Administrators group, checking
  ''' group-SID claims first and then the role test; any exception, including access denial, yields
  ''' False.
  ''' </summary>
  Public Shared Function IsLocalAdmin() As Boolean
    Dim WI As System.Security.Principal.WindowsIdentity = Nothing

    Try
      WI = System.Security.Principal.WindowsIdentity.GetCurrent()
      Dim WP As New System.Security.Principal.WindowsPrincipal(WI)

      ' S-1-5-32-544 is the well-known SID of the built-in Administrators group. Mono's identity
      ' carries no group claims; its principal answers the role (root holds it).
      Return WP.Claims.
          Any(Function(c) c.Type = System.Security.Claims.ClaimTypes.GroupSid AndAlso c.Value = "S-1-5-32-544") OrElse WP.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)

    Catch ex As UnauthorizedAccessException
      Return False
    Catch ex As Exception
      Return False
    Finally
      ' Disposing in Finally releases the identity on every exit path, including the returns
      ' inside both Catch blocks.
      If WI IsNot Nothing Then WI.Dispose()
    End Try

  End Function

  ''' <summary>
  ''' Appends a record of the secured symmetric key, the server certificate and its thumbprint to
  ''' cryptokey.bak in the program folder. Nothing is written when the folder is missing, and any
  ''' failure is only logged, never rethrown.
  ''' </summary>
  Public Shared Sub BackupSecuredSymmetricKey(globalSettings As GlobalSettings, log As Logfile)
    log.AddHeader1("BackupSecuredSymmetricKey")
    Try
      ' Write the key to the file with a toString so we can restore the key from the file.
      If IO.Directory.Exists(GetProgramFolder) Then
        log.AddText("Opening backup file", True, "BackupSecuredSymmetricKey")
        ' Append mode keeps earlier records, so each call adds another block to the file instead
        ' of replacing it.
        Using sw As New System.IO.StreamWriter(GetProgramFolder & "cryptokey.bak", True, Encoding.Unicode)
          log.AddText("Writing to backup file", True, "BackupSecuredSymmetricKey")
          sw.WriteLine(String.Format("Key created on {0} {1}", Date.Now.ToLongDateString, Date.Now.ToLongTimeString))
          sw.WriteLine(String.Format("SecuredSymmetricKey - {0}", globalSettings.SecuredSymmetricKey))
          sw.WriteLine(String.Format("FenrirexServerCertificate - {0}", globalSettings.FenrirexServerCertificate))
          ' A certificate that fails to parse still produces an empty Thumbprint line, so each
          ' record keeps the same shape followed by a blank separator line.
          Try
            Using XCA As New AsymmetricCrypto()
              XCA.FromBase64Cert(globalSettings.FenrirexServerCertificate)
              sw.WriteLine(String.Format("Thumbprint - {0}", XCA.Certificate.Thumbprint))
            End Using
          Catch ex As Exception
            sw.WriteLine("Thumbprint - ")
          End Try

          sw.WriteLine("")
          sw.Flush()
          sw.Close()
          log.AddText("Closing backup file", True, "BackupSecuredSymmetricKey")
        End Using
      End If
    Catch ex As Exception
      log.AddText(String.Format("Error backing up SecuredSymmetricKey: {0}", ex), True, "BackupSecuredSymmetricKey")
    End Try
    log.AddLineBlank()
  End Sub

  ''' <summary>
  ''' Walks the InnerException chain from the outer exception inward, one message per line; e.g. "A"
  ''' wrapping "B" wrapping "C" gives "A", "B", "C" on three lines, with a trailing newline.
  ''' </summary>
  Public Shared Function GetNestedExceptionMessage(ex As Exception) As String


    Dim sb As New StringBuilder

    Dim currentEx As Exception = ex
    sb.Append(ex.Message + Environment.NewLine)
    While currentEx.InnerException IsNot Nothing
      sb.Append(currentEx.InnerException.Message + Environment.NewLine)
      currentEx = currentEx.InnerException
    End While

    Return sb.ToString

  End Function

  ''' <summary>
  ''' Returns the concatenated text of every node when the input parses as XML; otherwise the input
  ''' comes back unchanged, so plain strings pass straight through.
  ''' </summary>
  Public Shared Function ConvertFromXmlInnerText(sourceXML As String) As String
    Dim xmlDoc As New Xml.XmlDocument
    ' With no resolver, LoadXml does not fetch external DTDs or entities that the input refers to.
    xmlDoc.XmlResolver = Nothing

    Try
      xmlDoc.LoadXml(sourceXML)

      Return xmlDoc.InnerText

    Catch ex As Exception
      ' Do Nothing
    End Try

    Return sourceXML

  End Function


  ''' <summary>
  ''' Like ConvertFromXmlInnerText, but returns only the text of the first top-level node after any
  ''' XML declaration; unparsable input is returned as is.
  ''' </summary>
  Public Shared Function ConvertFromXmlChildNode(sourceXML As String) As String
    Dim xmlDoc As New Xml.XmlDocument
    xmlDoc.XmlResolver = Nothing
    Try
      xmlDoc.LoadXml(sourceXML)

      'If the return data has a declaration element then return the subsequent child element
      If xmlDoc.ChildNodes(0).GetType Is GetType(Xml.XmlDeclaration) Then
        Return xmlDoc.ChildNodes(1).InnerText
      End If

      Return xmlDoc.ChildNodes(0).InnerText

    Catch ex As Exception
      ' Do Nothing 
    End Try
    Return sourceXML

  End Function

  ''' <summary>
  ''' Returns a random word from dictionary.txt in the program folder that respects the configured
  ''' minimum answer length; any failure inside the Try, such as a missing file or registry value,
  ''' yields an empty string.
  ''' </summary>
  Public Shared Function PinPhraseGenerateCodeword() As String

    Dim settings As GlobalSettings

    settings = Singleton.Instance.GetGlobalSettings

    Try

      Dim wordList As New Fenrirex.Core.Dictionary With {.MinimumWordLength = settings.PinPhraseMinAnswerLength}
      wordList.Load(GetProgramFolder() & "dictionary.txt")
      Return wordList.GetRandomWord

    Catch ex As Exception

      Return String.Empty

    End Try


  End Function

  ''' <summary>
  ''' Sends one message synchronously by SMS or email and returns whether it was delivered. SMS
  ''' always uses the first configured provider; email passes both configured SMTP servers to
  ''' DeliverEmailMessage. Any other delivery method returns False.
  ''' </summary>
  Public Shared Function PerformMessageDelivery(product As ApplicationProviderLibraries,
                                       deliveryMechanism As DeliveryMethods,
                                       globalSettings As GlobalSettings,
                                       toAddress As String,
                                       subject As String,
                                       message As String,
                                       log As Logfile) As Boolean


    Select Case deliveryMechanism

      Case DeliveryMethods.SMS

        ' The SMS text is shaped by product: PinGrid puts the subject on its own line above the
        ' message, PinPhrase and PinPass send the message bare, and any other product gets
        ' "subject: message" on one line.
        Select Case product

          Case ApplicationProviderLibraries.PinGrid

            message = String.Format("{0}: {1}{2}", subject, vbCrLf, message)

          Case ApplicationProviderLibraries.PinPhrase

          Case ApplicationProviderLibraries.PinPass

          Case Else

            message = String.Format("{0}: {1}", subject, message)

        End Select

        Try
          ' Only the first character of the provider's text form is logged; an empty provider
          ' string makes Substring throw into the Catch below.
          log.AddText(String.Format("Initialising Core SMS send. Using SMS Provider: {0}", globalSettings.SMSProviders(0).ToString.Substring(0, 1)), True, "PerformMessageDelivery")
          Dim smsSender As New SmsProvider
          smsSender.Load(globalSettings.SMSProviders(0))
          smsSender.DefaultInternationalDialingCode = globalSettings.SMSDefaultCountryCode
          smsSender.SendSMS(toAddress, message)
          ' ErrorCode 0 counts as success; any other code is logged with the provider's message
          ' and written to the event log as a warning.
          If smsSender.ErrorCode = 0 Then
            log.AddText(String.Format("SMS successfully sent to {0}", toAddress), True, "PerformMessageDelivery")
            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("SMS successfully sent to {0}", toAddress), EventLogEntryType.Information, 1520)
            Return True
          Else
            log.AddText(String.Format("SMS could not be sent to {0}. ({1}). {2}", toAddress, smsSender.ErrorCode, smsSender.ErrorMessage), True, "PerformMessageDelivery")
            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("SMS could not be sent to {0}{1}({2}) {3}", toAddress, vbCrLf, smsSender.ErrorCode, smsSender.ErrorMessage), System.Diagnostics.EventLogEntryType.Warning, 2517)
            Return False
          End If

        Catch ex As Exception
          ' An exception leaves the Select without returning, so control falls through to the
          ' final Return False.
          log.AddText(String.Format("Failed to send SMS. {0}", ex.Message), True, "PerformMessageDelivery")
        End Try

      Case DeliveryMethods.Email

        ' The email subject gets " token" appended; e.g. the subject "Phrase" is sent as "Phrase
        ' token".
        subject = subject & " token"

        Dim messageSent As Boolean

        ' If DeliverEmailMessage throws, messageSent keeps its default False, and that value is
        ' returned.
        Try
          messageSent = Global.Fenrirex.Core.Message.DeliverEmailMessage(globalSettings.SMTPServer1,
                                          globalSettings.SMTPPort1,
                                          globalSettings.SMTPServer2,
                                          globalSettings.SMTPPort2,
                                          globalSettings.SMTPEnableSSL,
                                          globalSettings.SMTPUseWindowsCredentials,
                                          globalSettings.SMTPUsername,
                                          globalSettings.SMTPPassword,
                                          globalSettings.SMTPFromAddress,
                                          toAddress,
                                          subject,
                                          message,
                                          log)

        Catch ex As Exception
          log.AddText("Failed to send email. " & ex.Message, True, "PerformMessageDelivery")
        End Try

        If messageSent = True Then
          log.AddText(String.Format("Email successfully sent to {0}", toAddress), True, "PerformMessageDelivery")
          EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Email successfully sent to {0}", toAddress), EventLogEntryType.Information, 1516)
        End If

        Return messageSent

    End Select

    Return False

  End Function


  ''' <summary>
  ''' Delivers a real-time token for one product unless the same token is still live in that
  ''' product's buffer. Returns True when a send was started and the buffer saved. The send runs on
  ''' a task that is never awaited, so True means the token was queued and recorded, not that the
  ''' provider accepted it.
  ''' </summary>
  Public Shared Function SendRealTimeToken(authUser As User,
                                          coreSettings As GlobalSettings,
                                          product As ApplicationProviderLibraries,
                                          delivery As DeliveryMethods,
                                          tokenMessage As String,
                                          message As String,
                                          log As Logfile) As Boolean

    If log IsNot Nothing Then log.AddText(String.Format("SendRealTimeToken called for user account {0}.", authUser.AccountName), True, "SendRealTimeToken")
    If log IsNot Nothing Then log.AddText(String.Format("Product                                   {0}.", product), True, "SendRealTimeToken")
    If log IsNot Nothing Then log.AddText(String.Format("Delivery                                  {0}.", delivery), True, "SendRealTimeToken")

    Dim pinDescription As String = Nothing
    Dim tokenBuffer As String() = Nothing
    ' Each product case returns False when the user is not enrolled for it. Otherwise it picks the
    ' label used as the message subject and the user's token buffer for that product.
    Select Case product

      Case ApplicationProviderLibraries.PinGrid

        If authUser.PinGridEnabled = False Then
          If log IsNot Nothing Then log.AddText(String.Format("{0}User account is not enabled for PINgrid. No realtime token will be sent.", vbCrLf), True, "SendRealTimeToken")
          Return False
        End If
        If log IsNot Nothing Then log.AddText("User account is enabled for PINgrid.", True, "SendRealTimeToken")
        pinDescription = "Grid Pattern"
        tokenBuffer = authUser.PinGridTokenBuffer

      Case ApplicationProviderLibraries.PinPhrase

        If authUser.PinPhraseEnabled = False Then
          If log IsNot Nothing Then log.AddText(String.Format("{0}User account is not enabled for PINphrase. No realtime token will be sent.", vbCrLf), True, "SendRealTimeToken")
          Return False
        End If
        If log IsNot Nothing Then log.AddText("User account is enabled for Phrase.", True, "SendRealTimeToken")
        pinDescription = "Phrase"
        tokenBuffer = authUser.PinPhraseTokenBuffer

      Case ApplicationProviderLibraries.PinPass

        If authUser.PinPassEnabled = False Then
          If log IsNot Nothing Then log.AddText(String.Format("{0}User account is not enabled for PINpass. No realtime token will be sent.", vbCrLf), True, "SendRealTimeToken")
          Return False
        End If
        If log IsNot Nothing Then log.AddText("User account is enabled for One Time Code.", True, "SendRealTimeToken")
        pinDescription = "One Time Code"
        tokenBuffer = authUser.PinPassTokenBuffer

    End Select

    If log IsNot Nothing Then log.AddText(String.Format("Showing users {0} Token buffer.", authUser.AccountName), True, "SendRealTimeToken")
    For Each nextToken In tokenBuffer
      If log IsNot Nothing Then log.AddText(String.Format("{0}", nextToken), True, "SendRealTimeToken")
    Next

    If log IsNot Nothing Then log.AddText(String.Format("Deliverying token {0}", tokenMessage), True, "SendRealTimeToken")

    Try
      ' The first 16 characters are decoded only for diagnostics; a decode failure is logged and
      ' does not stop delivery.
      If log IsNot Nothing Then log.AddText(String.Format("Converted DateTime Token = {0}", Engine.GetDateTimefromMessage(tokenMessage.Substring(0, 16), Engine.DefaultTimeStep)), True, "SendRealTimeToken")
      If log IsNot Nothing Then log.AddText(String.Format("Converted HEX Message =  {0}", Fenrirex.PinPass.Engine.ConvertPinPassHexMessageToStandardMessage(tokenMessage.Substring(0, 16), Fenrirex.PinPass.Engine.DefaultTimeStep)), True, "SendRealTimeToken")
    Catch ex As Exception
      If log IsNot Nothing Then log.AddText("Unable to convert token", True, "SendRealTimeToken")
    End Try

    Dim messageSent As Boolean

    Select Case delivery

      Case DeliveryMethods.SMS

        ' MessageExistsinBuffer also prunes expired entries from tokenBuffer through ByRef. The
        ' buffer stored later therefore holds only tokens within RealTimeTokenLifespan minutes,
        ' plus the new one.
        If MessageExistsinBuffer(product, tokenBuffer, tokenMessage, coreSettings.RealTimeTokenLifespan, log) = False Then
          ' The quota check also rewrites authUser.SMSRetryQueue in place, dropping old entries,
          ' before it answers.
          If TokenSendLimitAvailable(authUser.SMSRetryQueue, coreSettings.SMSSendLimit, delivery) = True Then
            If log IsNot Nothing Then log.AddText("Message does not exist in buffer. Sending SMS with RealTime token.", True, "SendRealTimeToken")
            ' The lambda captures log, authUser and message, and the task is fire-and-forget, so
            ' delivery may finish after this method has already returned and saved the user.
            Dim SMSTask As Task = Task.Run(Sub()
                                             If log IsNot Nothing Then log.AddText("Calling PerformMessageDelivery - SMS.", True, "SendRealTimeToken")
                                             If Common.PerformMessageDelivery(product, DeliveryMethods.SMS, coreSettings, authUser.MobileNumber, pinDescription, message, log) Then
                                               If log IsNot Nothing Then log.AddText(String.Format("{0} token successfully sent via SMS to {1}", NormaliseProductName(product), authUser.MobileNumber), True, "SendRealTimeToken")
                                               EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("{0} token successfully sent via SMS to {1}", NormaliseProductName(product), authUser.MobileNumber), EventLogEntryType.Information, 1522)
                                             End If
                                           End Sub)

            If log IsNot Nothing Then log.AddText(String.Format("Adding {0} token to Buffer. Assuming messageSent is true.", tokenMessage), True, "SendRealTimeToken")
            ' The send time is recorded before the task completes, so the attempt counts against
            ' the hourly limit whether or not delivery succeeds.
            authUser.SMSRetryQueue = AddDateToSMSQueue(authUser.SMSRetryQueue)
            AddTokentoBuffer(tokenBuffer, tokenMessage)
            messageSent = True
          End If
        End If

      Case DeliveryMethods.Email

        ' Email has no send limit; only the duplicate-token check guards it.
        If MessageExistsinBuffer(product, tokenBuffer, tokenMessage, coreSettings.RealTimeTokenLifespan, log) = False Then
          If log IsNot Nothing Then log.AddText("Message does not exist in buffer. Sending Email with RealTime token.", True, "SendRealTimeToken")
          Dim EmailTask As Task = Task.Run(Sub()
                                             If log IsNot Nothing Then log.AddText("Calling PerformMessageDelivery - Email.", True, "SendRealTimeToken")
                                             If Common.PerformMessageDelivery(product, DeliveryMethods.Email, coreSettings, authUser.MailAddress, pinDescription, message, log) Then
                                               If log IsNot Nothing Then log.AddText(String.Format("{0} token successfully sent via eMail to {1} ", NormaliseProductName(product), authUser.MailAddress), True, "SendRealTimeToken")
                                               EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("{0} token successfully sent via eMail to {1}", NormaliseProductName(product), authUser.MailAddress), EventLogEntryType.Information, 1521)
                                             End If
                                           End Sub)

          If log IsNot Nothing Then log.AddText(String.Format("Adding {0} token to Buffer. Assuming messageSent is true.", tokenMessage), True, "SendRealTimeToken")
          AddTokentoBuffer(tokenBuffer, tokenMessage)
          messageSent = True
        End If

    End Select

    ' The updated buffer is written back to the property that matches the product, then the user
    ' is saved. When nothing was sent, neither the pruned buffer nor the user is saved here.
    If messageSent = True Then

      If log IsNot Nothing Then log.AddText("Message sent", True, "SendRealTimeToken")
      Select Case product

        Case ApplicationProviderLibraries.PinPass

          authUser.PinPassTokenBuffer = tokenBuffer
          If log IsNot Nothing Then log.AddText("PinPassTokenBuffer updated. Displaying updated tokenBuffer", True, "SendRealTimeToken")
          For Each nextToken In authUser.PinPassTokenBuffer
            If log IsNot Nothing Then log.AddText(String.Format("{0}", nextToken), True, "SendRealTimeToken")
          Next

        Case ApplicationProviderLibraries.PinPhrase

          authUser.PinPhraseTokenBuffer = tokenBuffer
          If log IsNot Nothing Then log.AddText("PinPhraseTokenBuffer updated. Displaying updated tokenBuffer.", True, "SendRealTimeToken")
          For Each nextToken In authUser.PinPhraseTokenBuffer
            If log IsNot Nothing Then log.AddText(String.Format("{0}", nextToken), True, "SendRealTimeToken")
          Next

        Case ApplicationProviderLibraries.PinGrid

          authUser.PinGridTokenBuffer = tokenBuffer
          If log IsNot Nothing Then log.AddText("PinGridTokenBuffer updated. Displaying updated tokenBuffer.", True, "SendRealTimeToken")
          For Each nextToken In authUser.PinGridTokenBuffer
            If log IsNot Nothing Then log.AddText(String.Format("{0}", nextToken), True, "SendRealTimeToken")
          Next

      End Select

      If log IsNot Nothing Then log.AddText("Saving user object.", True, "SendRealTimeToken")
      authUser.Save(False)

    End If

    Return messageSent

  End Function

  ''' <summary>
  ''' Rebuilds the buffer with the new token at index 0, followed by the existing non-empty entries,
  ''' so the newest token always comes first; e.g. {"B", "", "A"} plus "C" becomes {"C", "B", "A"}.
  ''' A null or empty buffer yields a one-element array.
  ''' </summary>
  Public Shared Sub AddTokentoBuffer(ByRef buffer As String(), tokenMessage As String)
    Dim labelListTemp As New List(Of String)
    If buffer IsNot Nothing AndAlso buffer.Length > 0 Then
      For Each entry In buffer
        If String.IsNullOrEmpty(entry) = False Then labelListTemp.Add(entry)
      Next
    End If
    labelListTemp.Insert(0, tokenMessage)
    buffer = labelListTemp.ToArray
  End Sub

  ''' <summary>
  ''' Prunes the buffer to entries no older than tokenLifeSpan minutes and reports whether
  ''' tokenMessage is among the survivors. A null or empty buffer, or an empty token, returns False
  ''' before any pruning, so the buffer is left untouched.
  ''' </summary>
  Public Shared Function MessageExistsinBuffer(product As ApplicationProviderLibraries,
                                               ByRef buffer As String(),
                                               tokenMessage As String,
                                               tokenLifeSpan As Integer,
                                               log As Logfile) As Boolean


    'Sanity checks
    Dim labelListTemp As New List(Of String)
    If buffer Is Nothing Then Return False
    If buffer.Length = 0 Then Return False
    If String.IsNullOrEmpty(tokenMessage) Then Return False

    Dim tokenDatetime As Date
    If log IsNot Nothing Then log.AddText(String.Format("{0} Product {1}", vbCrLf, product), True, "MessageExistsinBuffer")
    If log IsNot Nothing Then log.AddText("Enumerating buffer", True, "MessageExistsinBuffer")

    For Each entry In buffer
      Try

        If log IsNot Nothing Then log.AddText(String.Format("{0}", entry), True, "MessageExistsinBuffer")

        ' PinPass entries carry an encoded time in their first 16 characters, which the engine
        ' decodes. Other products store a plain prefix: four digits of year, then two digits each
        ' of month, day, hour and minute, with seconds set to zero.
        If product = ApplicationProviderLibraries.PinPass Then
          tokenDatetime = Engine.GetDateTimefromMessage(entry.Substring(0, 16), Engine.DefaultTimeStep)
        Else
          tokenDatetime = New Date(entry.Substring(0, 4), entry.Substring(4, 2), entry.Substring(6, 2), entry.Substring(8, 2), entry.Substring(10, 2), 0)
        End If

        ' Ages are measured against UtcNow, so stored times are taken as UTC, and an entry whose
        ' minute difference equals the lifespan is still kept. Entries that fail to parse throw
        ' into the empty Catch and are dropped from the buffer.
        If Dates.DateDiff(Dates.DateInterval.Minute, tokenDatetime, Date.UtcNow) <= tokenLifeSpan Then labelListTemp.Add(entry)

      Catch ex As Exception
      End Try
    Next

    buffer = labelListTemp.ToArray
    If log IsNot Nothing Then log.AddText("Displaying buffer after cleanup", True, "MessageExistsinBuffer")
    For Each entry In buffer
      If log IsNot Nothing Then log.AddText(String.Format("{0}", entry), True, "MessageExistsinBuffer")
    Next

    If log IsNot Nothing Then log.AddText(String.Format("tokenMessage {0} exists In tmpBuffer = {1}", tokenMessage, labelListTemp.Contains(tokenMessage)), True, "MessageExistsinBuffer")
    Return labelListTemp.Contains(tokenMessage)
  End Function

  ''' <summary>
  ''' Counts SMS send times from the last hour and returns False once that count reaches
  ''' maxSMSSentPerHour; non-SMS delivery and a null queue always pass. E.g. with a limit of 3 and
  ''' three recent sends, rIndex ends at 3 and the send is refused.
  ''' </summary>
  Public Shared Function TokenSendLimitAvailable(ByRef SMSRetryQueue As Date(),
                                                 maxSMSSentPerHour As Integer,
                                                 delivery As DeliveryMethods) As Boolean
    Dim rIndex As Integer
    If delivery <> DeliveryMethods.SMS Then Return True
    If SMSRetryQueue Is Nothing Then Return True
    Dim tmpBuffer(SMSRetryQueue.Length - 1) As Date
    For Each entry In SMSRetryQueue
      Try

        ' Entries less than an hour old are copied to the front of tmpBuffer and counted in
        ' rIndex; entries that throw are skipped silently.
        If Dates.DateDiff(Dates.DateInterval.Hour, entry, Date.UtcNow, Dates.FirstDayOfWeek.Sunday, Dates.FirstWeekOfYear.Jan1) < 1 Then
          tmpBuffer(rIndex) = entry
          rIndex += 1
        End If

      Catch ex As Exception
      End Try
    Next

    ReDim SMSRetryQueue(tmpBuffer.Length - 1)
    SMSRetryQueue = tmpBuffer

    If rIndex >= maxSMSSentPerHour Then
      Return False
    Else
      Return True
    End If
  End Function

  ''' <summary>
  ''' Returns a new array holding only the times less than an hour old, with the current UTC time
  ''' appended at the end; a null or empty input gives a single entry.
  ''' </summary>
  Public Shared Function AddDateToSMSQueue(input As Date()) As Date()
    Dim dateTimeListTemp As New List(Of Date)
    If input IsNot Nothing AndAlso input.Length > 0 Then
      For Each entry In input
        If Dates.DateDiff(Dates.DateInterval.Hour, entry, Date.UtcNow, Dates.FirstDayOfWeek.Sunday, Dates.FirstWeekOfYear.Jan1) < 1 Then
          dateTimeListTemp.Add(entry)
        End If
      Next
    End If
    dateTimeListTemp.Add(Date.UtcNow)
    Return dateTimeListTemp.ToArray
  End Function

  ''' <summary>
  ''' Maps the three products to the labels used in log and event-log text; any other value falls
  ''' back to its enum name.
  ''' </summary>
  Public Shared Function NormaliseProductName(product As ApplicationProviderLibraries) As String

    Select Case product

      Case ApplicationProviderLibraries.PinGrid
        Return "Grid"

      Case ApplicationProviderLibraries.PinPass
        Return "One Time Code"

      Case ApplicationProviderLibraries.PinPhrase
        Return "Phrase"

      Case Else
        Return product.ToString

    End Select


  End Function


  ''' <summary>
  ''' Flat comparison: two Nothing values match and a single Nothing does not. Otherwise the counts
  ''' must agree and the elements must be equal pairwise, in order, under default equality.
  ''' </summary>
  Public Shared Function IsArraySame(Of T)(array1 As IEnumerable(Of T), array2 As IEnumerable(Of T)) As Boolean

    If array1 Is Nothing Then Return array2 Is Nothing

    If array2 Is Nothing Then
      Return False
    ElseIf array1.Count <> array2.Count Then
      Return False
    Else
      Return array1.SequenceEqual(array2)
    End If

  End Function

  ''' <summary>
  ''' Applies the same null and count rules, then boxes both sequences into Object arrays so that
  ''' IsNestedArraySame can descend into elements that are themselves arrays.
  ''' </summary>
  Public Shared Function IsNestedEnumerableSame(Of T)(array1 As IEnumerable(Of T), array2 As IEnumerable(Of T)) As Boolean

    If array1 Is Nothing Then Return array2 Is Nothing

    If array2 Is Nothing Then
      Return False
    ElseIf array1.Count <> array2.Count Then
      Return False
    Else
      Return IsNestedArraySame(array1.Cast(Of Object).ToArray(), array2.Cast(Of Object).ToArray())
    End If

  End Function


  ''' <summary>
  ''' Compares element by element, recursing when both sides hold arrays and failing when only one
  ''' does. Two Nothing elements count as equal; other elements use Equals. E.g. {"a", {"b", "c"}}
  ''' matches an identical structure but not {"a", {"b", "d"}} or {"a", "b"}.
  ''' </summary>
  Public Shared Function IsNestedArraySame(array1 As Object(), array2 As Object()) As Boolean
    If array1 Is Nothing Then Return array2 Is Nothing
    If array2 Is Nothing Then
      Return False
    ElseIf array1.Length <> array2.Length Then
      Return False
    Else
      For index As Integer = 0 To array1.Length - 1
        If IsArray(array1(index)) Then
          If IsArray(array2(index)) Then
            If IsNestedArraySame(CType(array1(index), Object()), CType(array2(index), Object())) Then
              Continue For
            Else
              Return False
            End If
          Else
            Return False
          End If
        Else
          If IsArray(array2(index)) Then
            Return False
          ElseIf array1(index) Is Nothing Then
            If array2(index) IsNot Nothing Then Return False
          ElseIf array2(index) Is Nothing Then
            Return False
          ElseIf array1(index).Equals(array2(index)) = False Then
            Return False
          End If
        End If
      Next
      Return True
    End If
  End Function

  ''' <summary>
  ''' On Windows, "C:\App" becomes "C:\App\", and a path that already ends in the separator is
  ''' returned unchanged.
  ''' </summary>
  Public Shared Function PathWithSlash(strPath As String) As String

    ' Empty or Nothing input returns Nothing rather than a lone separator.
    If Len(strPath) > 0 Then

      If Right(strPath, 1) = IO.Path.DirectorySeparatorChar Then
        Return strPath
      Else
        Return strPath & IO.Path.DirectorySeparatorChar
      End If

    Else
      Return Nothing
    End If

  End Function

  ''' <summary>
  ''' Reads the ProgramFolder value through the Registry wrapper; any failure during the read is
  ''' rethrown as an ApplicationException naming the key, with the original kept as the inner
  ''' exception.
  ''' </summary>
  Public Shared Function GetProgramFolder() As String

    Try

      Dim reg As New Registry()
      ' The result always ends in a separator, so callers append file names like "dictionary.txt"
      ' directly.
      Return PathWithSlash(reg.GetValue("ProgramFolder", RegistryValueKind.String, Nothing).ToString)

    Catch ex As Exception
      Throw New ApplicationException("Error loading the ProgramFolder key from the registry.", ex)

    End Try


  End Function

  ''' <summary>
  ''' Reports only whether the Registry wrapper's key path exists; no value is read.
  ''' </summary>
  Public Shared Function IsAuthenticationServer() As Boolean
    Dim reg As New Registry()
    Return reg.KeyPathExists
  End Function


  ''' <summary>
  ''' Returns the registry string exactly as stored, with no splitting or checking here; a failed
  ''' read surfaces as an ApplicationException.
  ''' </summary>
  Public Shared Function GetAllowedHttpIpAddresses() As String

    Try

      Dim reg As New Registry()
      Return reg.GetValue("AllowedHttpIpAddresses", RegistryValueKind.String, Nothing).ToString

    Catch ex As Exception
      Throw New ApplicationException("Error loading the AllowedHttpIpAddresses key from the registry.", ex)

    End Try


  End Function


  'RadiusAccessChallengeOverrideIpAddresses
  Public Shared Overloads Function GetRadiusAccessChallengeOverrideIpAddresses() As String

    Try

      ' Follows the same read-or-wrap pattern as GetAllowedHttpIpAddresses, using its own value
      ' name.
      Dim reg As New Registry()
      Return reg.GetValue("RadiusAccessChallengeOverrideIpAddresses", RegistryValueKind.String, Nothing).ToString

    Catch ex As Exception
      Throw New ApplicationException("Error loading the RadiusAccessChallengeOverrideIpAddresses key from the registry.", ex)

    End Try


  End Function

  ''' <summary>
  ''' The value is converted to UTC before formatting, so the offset is lost; e.g. 10:00 at +02:00
  ''' with the time included prints hour 08.
  ''' </summary>
  Public Shared Function GetUtcStringFromDateTimeOffset(dto As DateTimeOffset, IncludeTime As Boolean) As String
    Return GetStringFromDate(dto.UtcDateTime, IncludeTime)
  End Function

  ''' <summary>
  ''' Formats as day/month/year, adding 24-hour hours:minutes:seconds when IncludeTime is set. Each
  ''' part is padded to two digits, whatever the current culture, and GetDateFromString reads the
  ''' same layout back.
  ''' </summary>
  Public Shared Function GetStringFromDate(datDate As Date, Optional IncludeTime As Boolean = False) As String

    Dim strDateTime As String

    Dim yearNumber As Integer = datDate.Year
    Dim yearstr As String = yearNumber.ToString
    ' Short years are widened: one digit gets "000" in front (year 5 becomes "0005") and two
    ' digits get "20" (year 24 becomes "2024"). Three-digit years are left as they are.
    Select Case yearstr.Length
      Case 1
        yearstr = String.Format("000{0}", yearstr)
      Case 2
        yearstr = String.Format("20{0}", yearstr)
      Case Else
    End Select

    If IncludeTime Then
      strDateTime = String.Format("{0}/{1}/{2} {3}:{4}:{5}",
                                  datDate.Day.ToString.PadLeft(2, "0"c),
                                  datDate.Month.ToString.PadLeft(2, "0"c),
                                  yearstr,
                                  datDate.Hour.ToString.PadLeft(2, "0"c),
                                  datDate.Minute.ToString.PadLeft(2, "0"c),
                                  datDate.Second.ToString.PadLeft(2, "0"c)
                                  )
    Else
      strDateTime = String.Format("{0}/{1}/{2}",
                                  datDate.Day.ToString.PadLeft(2, "0"c),
                                  datDate.Month.ToString.PadLeft(2, "0"c),
                                  yearstr
                                  )
    End If

    Return strDateTime

  End Function

  ''' <summary>
  ''' Empty input returns Nothing, which for DateTimeOffset is its default value rather than a null.
  ''' Otherwise the parsed date gets a zero offset, so it is treated as UTC.
  ''' </summary>
  Public Shared Function GetDateTimeOffsetUtcFromString(strDateTime As String) As DateTimeOffset

    If String.IsNullOrEmpty(strDateTime) Then Return Nothing
    Return New DateTimeOffset(GetDateFromString(strDateTime), New TimeSpan)

  End Function

  ''' <summary>
  ''' Parses the day/month/year layout that GetStringFromDate produces, with an optional time part
  ''' after a space; the split parts are passed in reverse to the Date constructor. Empty input
  ''' returns the default Date.
  ''' </summary>
  Public Shared Function GetDateFromString(strDateTime As String) As Date

    If String.IsNullOrEmpty(strDateTime) Then Return Nothing

    Try

      If strDateTime.Contains(" ") Then
        Dim datestr As String = strDateTime.Split(" "c)(0)
        Dim timestr As String = strDateTime.Split(" "c)(1)

        ' The string parts convert implicitly to integers, so a two-digit year such as "24" means
        ' year 24. Any parse failure is rethrown as an ApplicationException quoting the input,
        ' without the inner exception.
        Return New Date(datestr.Split("/"c)(2), datestr.Split("/"c)(1), datestr.Split("/"c)(0), timestr.Split(":"c)(0), timestr.Split(":"c)(1), timestr.Split(":"c)(2))

      Else
        Return New Date(strDateTime.Split("/"c)(2), strDateTime.Split("/"c)(1), strDateTime.Split("/"c)(0))

      End If

    Catch ex As Exception
      Throw New ApplicationException(String.Format("Unable to convert {0} to a date.", strDateTime))

    End Try

  End Function

  ''' <summary>
  ''' Advances a time by count units of the cycle, with Weekly as count*7 days; None and any
  ''' unlisted cycle return the input unchanged. AddMonths clamps to the month's end, so one month
  ''' after the 31st lands on the last day of the next month.
  ''' </summary>
  Public Shared Function AddRepeatCycle(dateTime As DateTime,
                                        cycle As RepeatCycle,
                                        count As Integer) As DateTime

    If cycle = RepeatCycle.Daily Then
      Return dateTime.AddDays(count)
    ElseIf cycle = RepeatCycle.Hourly Then
      Return dateTime.AddHours(count)
    ElseIf cycle = RepeatCycle.Monthly Then
      Return dateTime.AddMonths(count)
    ElseIf cycle = RepeatCycle.None Then
      Return dateTime
    ElseIf cycle = RepeatCycle.Weekly Then
      Return dateTime.AddDays(count * 7)
    End If

    Return dateTime

  End Function
  ''' <summary>
  ''' Returns the four quadrant default colours in quadrant order, 1 to 4, as a new array on each
  ''' call.
  ''' </summary>
  Public Shared Function GetDefaultPinGridColors() As Integer()
    Return New List(Of Integer) From {Fenrirex.PinGrid.GridGraphics.MatrixColourQuadrant1Default,
                                      Fenrirex.PinGrid.GridGraphics.MatrixColourQuadrant2Default,
                                      Fenrirex.PinGrid.GridGraphics.MatrixColourQuadrant3Default,
                                      Fenrirex.PinGrid.GridGraphics.MatrixColourQuadrant4Default}.ToArray
  End Function

  ''' <summary>
  ''' True when the name contains none of the platform's invalid file-name characters. Path
  ''' separators count as invalid, so any path with directories fails; an empty name passes.
  ''' </summary>
  <SuppressMessage("Microsoft.Interoperability", "CA1404")>
  Public Shared Function IsValidFilename(name As String) As Boolean
    Return (name.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) < 0)
  End Function

  ''' <summary>
  ''' A trailing dot is rejected up front. Otherwise the name must classify as a DNS host name, so
  ''' an IPv4 literal yields False because CheckHostName reports it as IPv4.
  ''' </summary>
  Public Shared Function IsValidDnsName(name As String) As Boolean
    ' Ensure that the target Dns name is valid.

    If name.EndsWith(".") Then Return False

    Try

      Return UriHostNameType.Dns = [Uri].CheckHostName(name)

    Catch ex As Exception

      Return False

    End Try

  End Function


  ''' <summary>
  ''' Masks all but the last three characters; e.g. a ten-character number becomes seven asterisks
  ''' followed by its final three digits. Input shorter than three characters is returned unmasked,
  ''' and Nothing gives an empty string.
  ''' </summary>
  Public Shared Function FormatMobileNumberForReset(mobileNumber As String) As String

    If (mobileNumber Is Nothing) Then
      Return ""
    End If

    If (mobileNumber.Length < 3) Then
      Return mobileNumber
    End If

    Dim sb As New StringBuilder
    sb.Append(New String("*"c, mobileNumber.Length - 3))
    sb.Append(mobileNumber.Substring(mobileNumber.Length - 3))

    Return sb.ToString

  End Function

  Public Shared Function FormatEmailNumberForReset(email As String) As String

    If (email Is Nothing) Then
      Return ""
    End If

    If (email.Length < 3) Then
      Return email
    End If

    Dim sb As New StringBuilder

    ' If the email does not contain an @ or has more than one then assume the mailbox part is invalid so return string of * of length of the input - 3
    Dim parts() As String = email.Split("@"c)
    If parts.Length <> 2 Then
      sb.Append(New String("*"c, email.Length - 3))
      sb.Append(email.Substring(email.Length - 3))
      Return sb.ToString
    End If

    ' A one-character mailbox is kept as is, and a two-character one shows both characters with no
    ' asterisks.
    sb.Append(parts(0).Substring(0, 1))
    If parts(0).Length > 2 Then sb.Append(New String("*"c, parts(0).Length - 2))
    If parts(0).Length > 1 Then sb.Append(parts(0).Substring(parts(0).Length - 1))
    sb.Append("@")

    ' If the domain part of the email does not contain a "." or has more than one then assume the domain part is invalid so return string of *    
    Dim domainparts() As String = parts(1).Split("."c)
    ' A domain with no dot or with several dots, e.g. "mail.host.org", is fully starred and keeps
    ' only its length.
    If domainparts.Length <> 2 Then
      sb.Append(New String("*"c, parts(1).Length))
      Return sb.ToString
    End If

    sb.Append(domainparts(0).Substring(0, 1))
    If domainparts(0).Length > 2 Then sb.Append(New String("*"c, domainparts(0).Length - 2))
    If domainparts(0).Length > 1 Then sb.Append(domainparts(0).Substring(domainparts(0).Length - 1))
    sb.Append(".")
    sb.Append(domainparts(1))

    Return sb.ToString

  End Function

  ''' <summary>
  ''' A debug build is detected when the executing assembly's DebuggableAttribute disables JIT
  ''' optimisation; an assembly without that attribute reports False.
  ''' </summary>
  Public Shared Function IsDebugBuild() As Boolean
    Dim attributes As Object() = Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(System.Diagnostics.DebuggableAttribute), False)
    If (attributes.Length = 0) Then
      Return False
    End If

    For Each a As Object In attributes
      Dim d As System.Diagnostics.DebuggableAttribute = TryCast(a, System.Diagnostics.DebuggableAttribute)
      If (d IsNot Nothing) AndAlso d.IsJITOptimizerDisabled Then
        Return True
      End If
    Next
    Return False
  End Function

End Class
