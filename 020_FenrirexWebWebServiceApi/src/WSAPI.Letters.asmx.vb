' Exposes SOAP web methods that let an authenticated admin or operator send a one-time token,
' email HTML letters for the PINgrid, PINphrase and PINpass methods, and generate a new MIP,
' codeword or PIN. Every method uses the same guard order: InitialiseLog, log what was received,
' VerifyNetworkConnection, a 401 for anonymous callers, then a 403 when AdminOrOperatorRights
' fails. Only after the guards does the work run, inside a Try. All methods share the _log field
' of the partial WSAPI class and write each outcome both to it and to the
' EventLogs.FenrirexWebServiceAPI event log. Success entries use IDs 1677 to 1683, and each
' matching failure uses the same number plus 2000, for example 1678 and 3678 for SendToken.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Fenrirex.Core

Partial Public Class WSAPI
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Sends a token to the named account through Core.Message.SendToken and then saves the user.
    ''' On success it returns a confirmation naming the account. A failed guard returns Nothing
    ''' instead of raising a fault, so a caller must treat a null result as a refused or unreachable
    ''' call.
    ''' </summary>
    <WebMethod()>
    Public Function SendToken(ByVal accountName As String) As String
        ' Every method here calls InitialiseLog before writing to _log, and every later step
        ' writes to _log, including the guard branches, so this call has to stay first.
        InitialiseLog()
        _log.AddHeader1("SendToken")
        ' Values are logged as received, before any validation, so an empty accountName still
        ' shows in the log before the ArgumentNullException below.
        _log.AddText("Received Values           accountName: " & accountName, True)
        ' Here the identity lines come before the network check. In the other methods they come
        ' after it, so a failed VerifyNetworkConnection there leaves no identity lines in the log.
        _log.AddText(String.Format("Identity.Name: {0}", HttpContext.Current.User.Identity.Name), True)
        _log.AddText(String.Format("Identity.IsAuthenticated: {0}", HttpContext.Current.User.Identity.IsAuthenticated), True)
        'check if we can actually connect
        If VerifyNetworkConnection() = False Then
            ' A failed connectivity check returns Nothing without calling ReturnHTTPStatusCode.
            ' Because it runs before the authentication test, even an anonymous caller gets a
            ' plain null result here rather than a 401.
            Return Nothing
        End If
        'if the user is not authenticated, return a 401 error
        If HttpContext.Current.User.Identity.IsAuthenticated = False Then
            ' ReturnHTTPStatusCode receives the 401 and its text, but the method still has to
            ' Return Nothing itself so that none of the work below runs.
            ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
            Return Nothing
        End If
        'check if we have adminorOperatorrights , returns a message if true and a 403 http error message if not
        If AdminOrOperatorRights(False) = False Then
            ' The method name is passed so the 403 can name the refused operation. As with the
            ' 401, only the early Return stops execution.
            ReturnHTTPStatusCode403("SendToken")
            Return Nothing
        End If
        _log.AddText("Authentication OK", True)
        ' From here on everything is inside the Try. Input errors, lookup failures and send
        ' failures all end in the same Catch and reach the caller as a SoapException.
        Try
            If String.IsNullOrEmpty(accountName) Then
                ' String.IsNullOrEmpty makes an empty string fail here as well as Nothing. The
                ' exception is thrown inside the Try, so it surfaces as a SOAP client fault
                ' carrying this message.
                Throw New ArgumentNullException("accountName", "Value cannot be empty")
            End If
            _log.AddText("Getting message", True)
            Dim message As New Core.Message
            _log.AddText("Getting user", True)
            ' The Using block disposes the user once the send and the save finish, or as soon as
            ' either throws.
            Using user As Core.User = GetCoreUserProtected(accountName)
                _log.AddText("Calling SendToken", True)
                message.SendToken(user)
                ' The batch sent is kept on the user, as the console keeps it.
                user.Save(False)
            End Using
            ' The same text goes to _log and to the event log with ID 1678. The caller is named
            ' through GetCurrentIdentityName, not through the Identity.Name value logged earlier.
            _log.AddText(String.Format("The identity {0} sent a token to the account {1}.", GetCurrentIdentityName, accountName), True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} sent a token to the account {1}.", GetCurrentIdentityName, accountName), EventLogEntryType.Information, 1678)
            _log.AddLineBlank()
            Return String.Format("Token sent to {0} successfully.", accountName).ToString
        Catch ex As Exception
            ' The file log gets ex itself, which String.Format renders through ToString with the
            ' exception type and stack trace. The event log entry below gets only ex.Message.
            _log.AddText(String.Format("An error occurred while the identity {0} attempted to send a token to the account {1}.{2}Error: {3}",
                                       GetCurrentIdentityName, accountName, vbCrLf, ex), True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred while the identity {0} attempted to send a token to the account {1}.{2}Error: {3}",
                                                                                 GetCurrentIdentityName, accountName, vbCrLf, ex.Message), EventLogEntryType.Error, 3678)
            ' Every failure, including a server-side one, is reported with
            ' SoapException.ClientFaultCode. The original exception is not attached as an inner
            ' exception, so only its Message reaches the caller.
            Throw New SoapException(String.Format("An error occurred calling SendToken. {0}", ex.Message), SoapException.ClientFaultCode)
        End Try
    End Function
    ''' <summary>
    ''' Stores the given MIP on the user, emails an HTML PINgrid letter built from the user's
    ''' details and the named template, then saves the user. The confirmation it returns names the
    ''' email address the letter went to, not the account name.
    ''' </summary>
    <WebMethod()>
    Public Function SendHTMLPinGridLetter(ByVal accountName As String, ByVal templateName As String, ByVal MIP As String) As String
        InitialiseLog()
        ' The MIP is passed through Logfile.FormatPassword once, before the Try. That makes the
        ' same formatted value available to the received-values log, the success log and the
        ' Catch. The raw MIP is used only on the user and on the message.
        Dim OriginalMIP As String = Logfile.FormatPassword(MIP, "")
        _log.AddHeader1("SendHTMLPinGridLetter")
        _log.AddText("Received Values           accountName: " & accountName, True)
        _log.AddText("                         templateName: " & templateName, True)
        _log.AddText("                                  MIP: " & OriginalMIP, True)
        'check if we can actually connect
        If VerifyNetworkConnection() = False Then
            Return Nothing
        End If
        _log.AddText(String.Format("Identity.Name: {0}", HttpContext.Current.User.Identity.Name), True)
        _log.AddText(String.Format("Identity.IsAuthenticated: {0}", HttpContext.Current.User.Identity.IsAuthenticated), True)
        'if the user is not authenticated, return a 401 error
        If HttpContext.Current.User.Identity.IsAuthenticated = False Then
            ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
            Return Nothing
        End If
        'check if we have adminorOperatorrights , returns a message if true and a 403 http error message if not
        If AdminOrOperatorRights(False) = False Then
            ReturnHTTPStatusCode403("SendHTMLPinGridLetter")
            Return Nothing
        End If
        _log.AddText("Authentication OK", True)
        Try
            ' The inputs are checked in the order accountName, templateName, MIP, so the fault
            ' names the first empty one. For example, an empty templateName and an empty MIP give
            ' a fault about templateName only.
            If String.IsNullOrEmpty(accountName) Then
                Throw New ArgumentNullException("accountName", "Value cannot be empty")
            End If
            If String.IsNullOrEmpty(templateName) Then
                Throw New ArgumentNullException("templateName", "Value cannot be empty")
            End If
            If String.IsNullOrEmpty(MIP) Then
                Throw New ArgumentNullException("MIP", "Value cannot be empty")
            End If
            _log.AddText("Getting user", True)
            Using user As User = GetCoreUserProtected(accountName)
                ' A Nothing from GetCoreUserProtected becomes an ArgumentNullException here. A
                ' non-null user whose Exists is False gets its own message on the next check.
                If user Is Nothing Then Throw New ArgumentNullException("user")
                If user.Exists = False Then
                    Throw New ApplicationException("Unable to send a PINgrid HTML letter as the specified user account does not exist.")
                End If
                ' Only an address that Core.User.IsEmailAddressFormat accepts gets a letter.
                ' Otherwise the Else branch throws, and by then nothing has been set on the user,
                ' because SetPinGridMIP sits inside this branch.
                If Core.User.IsEmailAddressFormat(user.MailAddress) Then
                    ' The MIP is set on the user before the message is built. The Save(False)
                    ' further down runs only after SendHtmlMessage returns, so if the send throws,
                    ' this method never saves the user.
                    user.SetPinGridMIP(MIP, False)
                    Dim msg As New Messages.HtmlPinGridLetter
                    ' The grid dimensions come from the user, not from the request. msg.MIP
                    ' receives the raw MIP, not the formatted copy used for logging.
                    msg.MatrixSize = user.PinGridMatrixNumberOfSquares
                    msg.MIP = MIP
                    ' The SSP URL is read from global settings through the Core singleton on each
                    ' call, whereas PinGridGenerateMIP reads its settings through
                    ' GetCoreGlobalSettings.
                    msg.SSPURL = Fenrirex.Core.Singleton.Instance().GetGlobalSettings().SspUrl
                    msg.AccountName = user.AccountName
                    msg.FirstName = user.FirstName
                    msg.LastName = user.LastName
                    msg.DeliveryMethod = user.PinGridDelivery
                    msg.MobileNumber = user.MobileNumber
                    msg.EnableRemoteSeed = user.EnableRemoteSeed
                    ' The remote seed and its enable flag are both copied into the letter whatever
                    ' value the flag has.
                    msg.RemoteSeed = user.GetUserRemoteSeed
                    msg.EmailAddressTo = user.MailAddress
                    msg.HtmlTemplateFileName = templateName
                    Dim MessageProtected As New Core.Message
                    _log.AddText("Calling SendHtmlMessage", True)
                    ' A new Core.Message is created for each call. If SendHtmlMessage throws, the
                    ' code skips the Save and the success logs and goes straight to the Catch.
                    MessageProtected.SendHtmlMessage(msg)
                    user.Save(False)
                    ' The success log and event entry 1679 show OriginalMIP, the formatted form,
                    ' and never the raw parameter.
                    _log.AddText(String.Format("The identity {0} sent a PINgrid HTML letter for the user account {1} as follows:{2}MIP: {3}{4}Template Name: {5}",
                                               GetCurrentIdentityName, accountName, vbCrLf, OriginalMIP, vbCrLf, templateName), True)
                    EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} sent a PINgrid HTML letter for the user account {1} as follows:{2}MIP: {3}{4}Template Name: {5}",
                                                                                         GetCurrentIdentityName, accountName, vbCrLf, OriginalMIP, vbCrLf, templateName), EventLogEntryType.Information, 1679)
                    _log.AddLineBlank()
                    Return String.Format("PINgrid HTML letter sent to {0} successfully.", user.MailAddress).ToString
                Else
                    Throw New ApplicationException("An email can not be sent as the account does not have a valid email address.")
                End If
            End Using
        Catch ex As Exception
            ' The argument OriginalMIP & vbCrLf fills placeholder {3}. The line break after the
            ' MIP therefore comes from the argument, since the template has nothing between {3}
            ' and Template Name.
            _log.AddText(String.Format("An error occurred while the identity {0} attempted to send a PINgrid HTML letter for the user account {1} as follows:{2}MIP: {3}Template Name: {4}{5}Error: {6}",
                                     GetCurrentIdentityName, accountName, vbCrLf, OriginalMIP & vbCrLf, templateName, vbCrLf, ex), True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred while the identity {0} attempted to send a PINgrid HTML letter for the user account {1} as follows:{2}MIP: {3}Template Name: {4}{5}Error: {6}",
                                                                                 GetCurrentIdentityName, accountName, vbCrLf, OriginalMIP & vbCrLf, templateName, vbCrLf, ex.Message), EventLogEntryType.Error, 3679)
            Throw New SoapException(String.Format("An error occurred calling SendHTMLPinGridLetter. {0}", ex.Message), SoapException.ClientFaultCode)
        End Try
    End Function
    ''' <summary>
    ''' Emails an HTML PINphrase letter whose codeword is taken from the user's first stored
    ''' PINphrase answer. It sets nothing on the user and calls no Save, unlike
    ''' SendHTMLPinGridLetter.
    ''' </summary>
    <WebMethod()>
    Public Function SendHTMLPinPhraseLetter(ByVal accountName As String, ByVal templateName As String) As String
        InitialiseLog()
        _log.AddHeader1("SendHTMLPinPhraseLetter")
        _log.AddText("Received Values           accountName: " & accountName, True)
        _log.AddText("                         templateName: " & templateName, True)
        'check if we can actually connect
        If VerifyNetworkConnection() = False Then
            Return Nothing
        End If
        _log.AddText(String.Format("Identity.Name: {0}", HttpContext.Current.User.Identity.Name), True)
        _log.AddText(String.Format("Identity.IsAuthenticated: {0}", HttpContext.Current.User.Identity.IsAuthenticated), True)
        'if the user is not authenticated, return a 401 error
        If HttpContext.Current.User.Identity.IsAuthenticated = False Then
            ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
            Return Nothing
        End If
        'check if we have adminorOperatorrights , returns a message if true and a 403 http error message if not
        If AdminOrOperatorRights(False) = False Then
            ReturnHTTPStatusCode403("SendHTMLPinPhraseLetter")
            Return Nothing
        End If
        _log.AddText("Authentication OK", True)
        Try
            ' Both inputs are required, and accountName is checked before templateName, so when
            ' both are empty the fault names accountName.
            If String.IsNullOrEmpty(accountName) Then
                Throw New ArgumentNullException("accountName", "Value cannot be empty")
            End If
            If String.IsNullOrEmpty(templateName) Then
                Throw New ArgumentNullException("templateName", "Value cannot be empty")
            End If
            _log.AddText("Getting user", True)
            Using user As User = GetCoreUserProtected(accountName)
                If user Is Nothing Then Throw New ArgumentNullException("user")
                If user.Exists = False Then
                    Throw New ApplicationException("Unable to send a PINphrase HTML letter as the specified user account does not exist.")
                End If
                If Core.User.IsEmailAddressFormat(user.MailAddress) Then
                    Dim msg As New Messages.HtmlPinPhraseLetter
                    msg.SSPURL = Fenrirex.Core.Singleton.Instance().GetGlobalSettings().SspUrl
                    msg.AccountName = user.AccountName
                    msg.FirstName = user.FirstName
                    msg.LastName = user.LastName
                    ' PinPhraseAnswers(0) is split on the literal "<->" and the second piece is
                    ' upper-cased. For a stored entry "a<->blue" the codeword is "BLUE", and for
                    ' "a<->b<->c" it is "B". An entry without the separator splits into one
                    ' element, so index 1 throws IndexOutOfRangeException, which the Catch reports
                    ' as a SOAP fault.
                    msg.Codeword = Split(user.PinPhraseAnswers(0), "<->")(1).ToUpper
                    ' All three letter methods take DeliveryMethod from PinGridDelivery, whichever
                    ' method the letter is for.
                    msg.DeliveryMethod = user.PinGridDelivery
                    msg.MobileNumber = user.MobileNumber
                    msg.EmailAddressTo = user.MailAddress
                    msg.HtmlTemplateFileName = templateName
                    Dim MessageProtected As New Core.Message
                    _log.AddText("Calling SendHtmlMessage", True)
                    MessageProtected.SendHtmlMessage(msg)
                    _log.AddText(String.Format("The identity {0} sent a PINphrase HTML letter for the user account {1} as follows:{2}Template Name: {3}",
                                               GetCurrentIdentityName, accountName, vbCrLf, templateName), True)
                    ' Success is recorded as event 1680, and its failure counterpart in the Catch
                    ' is 3680.
                    EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} sent a PINphrase HTML letter for the user account {1} as follows:{2}Template Name: {3}",
                                                                                         GetCurrentIdentityName, accountName, vbCrLf, templateName), EventLogEntryType.Information, 1680)
                    _log.AddLineBlank()
                    Return String.Format("PINphrase HTML letter sent to {0} successfully.", user.MailAddress).ToString
                Else
                    Throw New ApplicationException("An email can not be sent as the account does not have a valid email address.")
                End If
            End Using
        Catch ex As Exception
            _log.AddText(String.Format("An error occurred while the identity {0} attempted to send a PINphrase HTML letter for the user account {1} as follows:{2}Template Name: {3}{4}Error: {5}",
                                     GetCurrentIdentityName, accountName, vbCrLf, templateName, vbCrLf, ex), True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred while the identity {0} attempted to send a PINphrase HTML letter for the user account {1} as follows:{2}Template Name: {3}{4}Error: {5}",
                                                                                 GetCurrentIdentityName, accountName, vbCrLf, templateName, vbCrLf, ex.Message), EventLogEntryType.Error, 3680)
            Throw New SoapException(String.Format("An error occurred calling SendHTMLPinPhraseLetter. {0}", ex.Message), SoapException.ClientFaultCode)
        End Try
    End Function
    ''' <summary>
    ''' Emails an HTML PINpass letter carrying the user's PIN, the PinPassPINisADpassword flag and
    ''' the remote seed details. Like the PINphrase letter, it sets nothing on the user and does not
    ''' save it.
    ''' </summary>
    <WebMethod()>
    Public Function SendHTMLPinPassLetter(ByVal accountName As String, ByVal templateName As String) As String
        InitialiseLog()
        _log.AddHeader1("SendHTMLPinPassLetter")
        _log.AddText("Received Values           accountName: " & accountName, True)
        _log.AddText("                         templateName: " & templateName, True)
        'check if we can actually connect
        If VerifyNetworkConnection() = False Then
            Return Nothing
        End If
        _log.AddText(String.Format("Identity.Name: {0}", HttpContext.Current.User.Identity.Name), True)
        _log.AddText(String.Format("Identity.IsAuthenticated: {0}", HttpContext.Current.User.Identity.IsAuthenticated), True)
        'if the user is not authenticated, return a 401 error
        If HttpContext.Current.User.Identity.IsAuthenticated = False Then
            ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
            Return Nothing
        End If
        'check if we have adminorOperatorrights , returns a message if true and a 403 http error message if not
        If AdminOrOperatorRights(False) = False Then
            ReturnHTTPStatusCode403("SendHTMLPinPassLetter")
            Return Nothing
        End If
        _log.AddText("Authentication OK", True)
        Try
            If String.IsNullOrEmpty(accountName) Then
                Throw New ArgumentNullException("accountName", "Value cannot be empty")
            End If
            If String.IsNullOrEmpty(templateName) Then
                Throw New ArgumentNullException("templateName", "Value cannot be empty")
            End If
            _log.AddText("Getting user", True)
            Using user As User = GetCoreUserProtected(accountName)
                If user Is Nothing Then Throw New ArgumentNullException("user")
                If user.Exists = False Then
                    Throw New ApplicationException("Unable to send a PINpass HTML letter as the specified user account does not exist.")
                End If
                If Core.User.IsEmailAddressFormat(user.MailAddress) Then
                    Dim msg As New Messages.HTMLPinPassLetter
                    msg.SSPURL = Fenrirex.Core.Singleton.Instance().GetGlobalSettings().SspUrl
                    msg.AccountName = user.AccountName
                    msg.FirstName = user.FirstName
                    msg.LastName = user.LastName
                    ' The flag and the PIN both come straight from the user record. Neither the
                    ' success text nor the error text includes the PIN; they name only the account
                    ' and the template.
                    msg.PINisADpassword = user.PinPassPINisADpassword
                    msg.EnableRemoteSeed = user.EnableRemoteSeed
                    msg.RemoteSeed = user.GetUserRemoteSeed
                    msg.DeliveryMethod = user.PinGridDelivery
                    msg.MobileNumber = user.MobileNumber
                    msg.EmailAddressTo = user.MailAddress
                    msg.PIN = user.PinPassPIN
                    msg.HtmlTemplateFileName = templateName
                    Dim MessageProtected As New Core.Message
                    _log.AddText("Calling SendHtmlMessage", True)
                    MessageProtected.SendHtmlMessage(msg)
                    _log.AddText(String.Format("The identity {0} sent a PINpass HTML letter for the user account {1} as follows:{2}Template Name: {3}",
                                               GetCurrentIdentityName, accountName, vbCrLf, templateName), True)
                    EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} sent a PINpass HTML letter for the user account {1} as follows:{2}Template Name: {3}",
                                                                                         GetCurrentIdentityName, accountName, vbCrLf, templateName), EventLogEntryType.Information, 1681)
                    _log.AddLineBlank()
                    ' The confirmation names the email address, as in the other two letter
                    ' methods.
                    Return String.Format("PINpass HTML letter sent to {0} successfully.", user.MailAddress).ToString
                Else
                    Throw New ApplicationException("An email can not be sent as the account does not have a valid email address.")
                End If
            End Using
        Catch ex As Exception
            _log.AddText(String.Format("An error occurred while the identity {0} attempted to send a PINpass HTML letter for the user account {1} as follows:{2}Template Name: {3}{4}Error: {5}",
                                     GetCurrentIdentityName, accountName, vbCrLf, templateName, vbCrLf, ex), True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred while the identity {0} attempted to send a PINpass HTML letter for the user account {1} as follows:{2}Template Name: {3}{4}Error: {5}",
                                                                                 GetCurrentIdentityName, accountName, vbCrLf, templateName, vbCrLf, ex.Message), EventLogEntryType.Error, 3681)
            Throw New SoapException(String.Format("An error occurred calling SendHTMLPinPassLetter. {0}", ex.Message), SoapException.ClientFaultCode)
        End Try
    End Function
    ''' <summary>
    ''' Generates a random MIP for a 6 by 6 or 8 by 8 grid, using the minimum length from global
    ''' settings, and returns it in clear to the caller. It touches no user account. Only the
    ''' FormatPassword form reaches either log.
    ''' </summary>
    <WebMethod()>
    Public Function PinGridGenerateMIP(ByVal gridSize As Integer, ByVal complexPattern As Boolean) As String
        InitialiseLog()
        _log.AddHeader1("PinGridGenerateMIP")
        _log.AddText("Received Values              gridSize: " & gridSize, True)
        _log.AddText("                       complexPattern: " & complexPattern.ToString, True)
        'check if we can actually connect
        If VerifyNetworkConnection() = False Then
            Return Nothing
        End If
        ' OriginalMIP is declared before the Try with String.Empty so the Catch can use it. A
        ' failure before generation, such as a bad gridSize or a settings error, logs an empty
        ' MIP.
        Dim OriginalMIP As String = String.Empty
        _log.AddText(String.Format("Identity.Name: {0}", HttpContext.Current.User.Identity.Name), True)
        _log.AddText(String.Format("Identity.IsAuthenticated: {0}", HttpContext.Current.User.Identity.IsAuthenticated), True)
        'if the user is not authenticated, return a 401 error
        If HttpContext.Current.User.Identity.IsAuthenticated = False Then
            ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
            Return Nothing
        End If
        'check if we have adminorOperatorrights , returns a message if true and a 403 http error message if not
        If AdminOrOperatorRights(False) = False Then
            ReturnHTTPStatusCode403("PinGridGenerateMIP")
            Return Nothing
        End If
        _log.AddText("Authentication OK", True)
        Try
            ' Only 6 and 8 pass this test. For gridSize 7 both comparisons are False, so the Or is
            ' False, and comparing that with False gives True, so the ArgumentException is thrown
            ' inside the Try and reaches the caller as a SoapException.
            If (gridSize = 6 Or gridSize = 8) = False Then Throw New ArgumentException("Value must be 6 or 8", "gridSize")
            _log.AddText("Getting Global Settings", True)
            Dim mSettings As GlobalSettings = GetCoreGlobalSettings()
            _log.AddText("Calling GenerateRandomMIP", True)
            ' GenerateRandomMIP receives the grid size, the configured PinGridMIPMinLength, the
            ' complexPattern flag and _log itself, so this request's log object is shared with the
            ' engine.
            Dim MIP As String = Fenrirex.PinGrid.Engine.GenerateRandomMIP(gridSize, mSettings.PinGridMIPMinLength, complexPattern, _log)
            _log.AddText(String.Format("MIP: {0}", Logfile.FormatPassword(MIP, "")), True)
            ' FormatPassword is applied a second time with the same arguments. The log line above
            ' uses one copy, and OriginalMIP keeps this one for the audit text and the Catch.
            OriginalMIP = Logfile.FormatPassword(MIP, "")
            ' The grid size fills both {2} and {3}, so for gridSize 8 the text reads Grid Size:
            ' 8X8.
            _log.AddText(String.Format("The identity {0} generated a new PINgrid MIP as follows:{1}Grid Size: {2}X{3}{4}MIP: {5}{6}Complex Pattern: {7}",
                                       GetCurrentIdentityName, vbCrLf, gridSize, gridSize, vbCrLf, OriginalMIP, vbCrLf, complexPattern), True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} generated a new PINgrid MIP as follows:{1}Grid Size: {2}X{3}{4}MIP: {5}{6}Complex Pattern: {7}",
                                                                                 GetCurrentIdentityName, vbCrLf, gridSize, gridSize, vbCrLf, OriginalMIP, vbCrLf, complexPattern), EventLogEntryType.Information, 1677)
            _log.AddText("Returning MIP", True)
            _log.AddLineBlank()
            ' The raw MIP is returned, not OriginalMIP.
            Return MIP
        Catch ex As Exception
            ' The error text is two String.Format results joined with &. The first holds the
            ' identity, and the second holds the grid, the MIP, the pattern flag and the error.
            _log.AddText(String.Format("An error occurred while the identity {0} attempted to generate a new PINgrid MIP as follows:{1}", GetCurrentIdentityName, vbCrLf) & _
                       String.Format("Grid Size: {0}X{1}{2}MIP: {3}{4}Complex Pattern: {5}{6}Error: {7}",
                                             gridSize, gridSize, vbCrLf, OriginalMIP, vbCrLf, complexPattern, vbCrLf, ex), True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred while the identity {0} attempted to generate a new PINgrid MIP as follows:{1}", GetCurrentIdentityName, vbCrLf) & _
                                            String.Format("Grid Size: {0}X{1}{2}MIP: {3}{4}Complex Pattern: {5}{6}Error: {7}",
                                                                                  gridSize, gridSize, vbCrLf, OriginalMIP, vbCrLf, complexPattern, vbCrLf, ex.Message), EventLogEntryType.Error, 3677)
            Throw New SoapException(String.Format("An error occurred calling PinGridGenerateMIP. {0}", ex.Message), SoapException.ClientFaultCode)
        End Try
    End Function
    ''' <summary>
    ''' Generates a PINphrase codeword through Common.PinPhraseGenerateCodeword and returns it. It
    ''' takes no arguments and, unlike the MIP and PIN generators, reads no global settings, so
    ''' there are no received values to log.
    ''' </summary>
    <WebMethod()>
    Public Function PinPhraseGenerateCodeword() As String
        InitialiseLog()
        _log.AddHeader1("PinPhraseGenerateCodeword")
        'check if we can actually connect
        If VerifyNetworkConnection() = False Then
            Return Nothing
        End If
        ' Starts empty so the Catch logs an empty codeword when the failure happens before
        ' generation.
        Dim OriginalCodeword As String = String.Empty
        _log.AddText(String.Format("Identity.Name: {0}", HttpContext.Current.User.Identity.Name), True)
        _log.AddText(String.Format("Identity.IsAuthenticated: {0}", HttpContext.Current.User.Identity.IsAuthenticated), True)
        'if the user is not authenticated, return a 401 error
        If HttpContext.Current.User.Identity.IsAuthenticated = False Then
            ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
            Return Nothing
        End If
        'check if we have adminorOperatorrights , returns a message if true and a 403 http error message if not
        If AdminOrOperatorRights(False) = False Then
            ReturnHTTPStatusCode403("PinPhraseGenerateCodeword")
            Return Nothing
        End If
        _log.AddText("Authentication OK", True)
        Try
            _log.AddText("Calling PinPhraseGenerateCodeword", True)
            Dim Codeword As String = Common.PinPhraseGenerateCodeword()
            ' The caller gets the raw codeword. Only the FormatPassword form is written to the
            ' file log and to event 1682.
            OriginalCodeword = Logfile.FormatPassword(Codeword, "")
            _log.AddText(String.Format("The identity {0} generated a new PINphrase Codeword as follows:{1}Codeword: {2}",
                                       GetCurrentIdentityName, vbCrLf, OriginalCodeword), True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} generated a new PINphrase Codeword as follows:{1}Codeword: {2}",
                                                                                 GetCurrentIdentityName, vbCrLf, OriginalCodeword), EventLogEntryType.Information, 1682)
            _log.AddText("Returning codeword", True)
            _log.AddLineBlank()
            Return Codeword
        Catch ex As Exception
            _log.AddText(String.Format("An error occurred while the identity {0} attempted to generate a new PINphrase Codeword as follows:{1}",
                                         GetCurrentIdentityName, vbCrLf) & String.Format("Codeword: {0}{1}Error: {2}", OriginalCodeword, vbCrLf, ex), True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred while the identity {0} attempted to generate a new PINphrase Codeword as follows:{1}",
                                                                                 GetCurrentIdentityName, vbCrLf) & String.Format("Codeword: {0}{1}Error: {2}", OriginalCodeword, vbCrLf, ex.Message), EventLogEntryType.Error, 3682)
            Throw New SoapException(String.Format("An error occurred calling PinPhraseGenerateCodeword. {0}", ex.Message), SoapException.ClientFaultCode)
        End Try
    End Function
    ''' <summary>
    ''' Generates a random PINpass PIN whose length is governed by PinPassPINMinLength from global
    ''' settings and returns it raw. Only the formatted copy reaches the logs, as event 1683 on
    ''' success.
    ''' </summary>
    <WebMethod()>
    Public Function PinPassGeneratePIN() As String
        InitialiseLog()
        _log.AddHeader1("PinPassGeneratePIN")
        'check if we can actually connect
        If VerifyNetworkConnection() = False Then
            Return Nothing
        End If
        ' Stays empty when GetCoreGlobalSettings or GenerateRandomPIN throws, so the failure entry
        ' 3683 then shows an empty PIN.
        Dim OriginalPIN As String = String.Empty
        _log.AddText(String.Format("Identity.Name: {0}", HttpContext.Current.User.Identity.Name), True)
        _log.AddText(String.Format("Identity.IsAuthenticated: {0}", HttpContext.Current.User.Identity.IsAuthenticated), True)
        'if the user is not authenticated, return a 401 error
        If HttpContext.Current.User.Identity.IsAuthenticated = False Then
            ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
            Return Nothing
        End If
        'check if we have adminorOperatorrights , returns a message if true and a 403 http error message if not
        If AdminOrOperatorRights(False) = False Then
            ReturnHTTPStatusCode403("PinPassGeneratePIN")
            Return Nothing
        End If
        _log.AddText("Authentication OK", True)
        Try
            _log.AddText("Getting Global Settings", True)
            Dim mSettings As GlobalSettings = GetCoreGlobalSettings()
            _log.AddText("Calling GenerateRandomPIN", True)
            ' The configured minimum length is the only input to GenerateRandomPIN; nothing from
            ' the request affects the PIN.
            Dim PIN As String = Fenrirex.PinPass.Engine.GenerateRandomPIN(mSettings.PinPassPINMinLength)
            OriginalPIN = Logfile.FormatPassword(PIN, "")
            _log.AddText(String.Format("The identity {0} generated a new PINpass PIN as follows:{1}PIN: {2}",
                                       GetCurrentIdentityName, vbCrLf, OriginalPIN), True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} generated a new PINpass PIN as follows:{1}PIN: {2}",
                                                                                 GetCurrentIdentityName, vbCrLf, OriginalPIN), EventLogEntryType.Information, 1683)
            _log.AddText("Returning pin", True)
            _log.AddLineBlank()
            Return PIN
        Catch ex As Exception
            _log.AddText(String.Format("An error occurred while the identity {0} attempted to generate a new PINpass PIN as follows:{1}PIN: {2}{3}Error: {4}",
                                       GetCurrentIdentityName, vbCrLf, OriginalPIN, vbCrLf, ex), True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred while the identity {0} attempted to generate a new PINpass PIN as follows:{1}PIN: {2}{3}Error: {4}",
                                                                                 GetCurrentIdentityName, vbCrLf, OriginalPIN, vbCrLf, ex.Message), EventLogEntryType.Error, 3683)
            Throw New SoapException(String.Format("An error occurred calling PinPassGeneratePIN. {0}", ex.Message), SoapException.ClientFaultCode)
        End Try
    End Function
End Class
