Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols

Imports Fenrirex.Common

Imports Fenrirex.WebServiceCore

Imports System.Security.Principal
Imports Fenrirex.Core

Partial Public Class WSAPI
    Inherits System.Web.Services.WebService

#Region " Presend Tokens "

    ''' <summary>
    ''' Forwards a presend-token request to Authenticate.SendPresendToken and returns its string
    ''' array to the client. Because tokenBuffer and SMSRetryQueue are declared ByRef, ASMX also
    ''' sends back whatever values those two variables hold after the call, together with the
    ''' result. Apart from the toAddress check, validating the arguments is left to Authenticate.
    ''' </summary>
    <WebMethod()> _
    Public Function SendPresendToken(ByVal product As ApplicationProviderLibraries, _
                                     ByRef tokenBuffer() As String, _
                                     ByVal lastLogins() As String, _
                                     ByVal tokensPerMessage As Integer, _
                                     ByVal codeLength As Integer, _
                                     ByVal seed() As Byte, _
                                     ByRef SMSRetryQueue() As DateTime, _
                                     ByVal delivery As DeliveryMethods, _
                                     ByVal toAddress As String, _
                                     ByVal PinPhraseAnswers() As String) As String()
        ' Every web method in this class starts the same way. The log is initialised and given a
        ' header, then each received value is written before any check runs, so a rejected call
        ' still leaves a record of its inputs. Arrays are logged by their length only, or as
        ' "null" when absent.
        InitialiseLog()
        _log.AddHeader1("SendPresendToken")
        _log.AddText("Received Values               product: " & product.ToString, True)
        _log.AddText("                   tokenBuffer length: " & If(tokenBuffer Is Nothing, "null", tokenBuffer.Length.ToString), True)
        _log.AddText("                  templateName length: " & If(lastLogins Is Nothing, "null", lastLogins.Length.ToString), True)
        _log.AddText("                     tokensPerMessage: " & tokensPerMessage, True)
        _log.AddText("                           codeLength: " & codeLength, True)
        _log.AddText("                          seed length: " & If(seed Is Nothing, "null", seed.Length.ToString), True)
        _log.AddText("                 SMSRetryQueue length: " & If(SMSRetryQueue Is Nothing, "null", SMSRetryQueue.Length.ToString), True)
        _log.AddText("                             delivery: " & delivery.ToString, True)
        _log.AddText("                            toAddress: " & toAddress, True)
        _log.AddText("              PinPhraseAnswers length: " & If(PinPhraseAnswers Is Nothing, "null", PinPhraseAnswers.Length.ToString), True)

        ' When VerifyNetworkConnection returns False, the method returns Nothing at once without
        ' raising a SOAP fault. Here it is the only gate before the work starts, as this method
        ' has no identity branch like the PIN phrase and token methods below.
        If VerifyNetworkConnection() = False Then Return Nothing

        Try
            ' This check sits inside the Try. An empty or null toAddress therefore goes through
            ' the catch below and reaches the client as a SoapException with a client fault code,
            ' not as a bare ArgumentNullException.
            If String.IsNullOrEmpty(toAddress) Then Throw New ArgumentNullException("toAddress", "Value cannot be empty")

            _log.AddText("Getting Global Settings", True)
            Dim gss As GlobalSettings = GetCoreGlobalSettings()

            _log.AddText("Getting authenticate", True)
            ' Settings are fetched fresh on each call and handed to Authenticate together with
            ' this request's log, so anything Authenticate writes lands in the same log.
            Dim aa As New Authenticate(_log, gss)

            _log.AddText("Calling SendPresendToken", True)
            ' The arguments are passed through in the order received, and the same _log is passed
            ' again as the last argument.
            Dim result As String() = aa.SendPresendToken(product, tokenBuffer, lastLogins, tokensPerMessage, codeLength, seed, SMSRetryQueue, delivery, toAddress, PinPhraseAnswers, _log)

            ' The null-conditional keeps a Nothing result from throwing here. In that case the log
            ' line shows an empty length and Nothing is returned to the client.
            _log.AddText("result length: " & result?.Length, True)
            _log.AddLineBlank()
            Return result
        Catch ex As Exception
            ' Failures are reported in three places with different detail. The local log gets
            ' ex.ToString with the stack trace. The Windows event log gets only ex.Message under
            ' this method's own event ID. The client gets a SoapException carrying ex.Message, so
            ' the stack trace never crosses the wire.
            _log.AddText("An error occurred while attempting to send a Presend Token to the address " & toAddress & " as follows:" & vbNewLine & _
                         "Error: " & ex.ToString, True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, "An error occurred while attempting to send a Presend Token to the address " & toAddress & " as follows:" & vbNewLine & _
                         "Error: " & ex.Message, EventLogEntryType.Error, 4112)

            ' Only the message text of the caught exception is copied into the SoapException; it
            ' is not attached as the inner exception.
            Throw New SoapException("An error occurred calling SendPresendToken. " & ex.Message, SoapException.ClientFaultCode)
        End Try
    End Function

#End Region

#Region " PIN Phrases "

    ''' <summary>
    ''' Adds one question to the PIN phrase question list held in global settings, then saves. Only
    ''' an authenticated caller with admin rights gets past the gate.
    ''' </summary>
    <WebMethod()> _
    Public Function PinPhraseAddQuestion(ByVal question As String) As String
        InitialiseLog()
        _log.AddHeader1("PinPhraseAddQuestion")
        _log.AddText("Received Values              question: " & question, True)

        If VerifyNetworkConnection() = False Then Return Nothing

        ' This check runs outside the Try and before authentication. An empty question is
        ' therefore thrown to the ASMX runtime as a plain ArgumentNullException, skipping the
        ' catch and its event log entry, and even an anonymous caller receives this error instead
        ' of a 401.
        If String.IsNullOrEmpty(question) Then Throw New ArgumentNullException("question", "Value cannot be empty")

        _log.AddText("Identity.Name: " & HttpContext.Current.User.Identity.Name, True)
        _log.AddText("Identity.IsAuthenticated: " & HttpContext.Current.User.Identity.IsAuthenticated, True)

        ' Order of rejection: an anonymous caller gets 401, and an authenticated caller without
        ' admin rights gets 403 through ReturnHTTPStatusCode403. In both cases the method returns
        ' Nothing instead of throwing, so the catch and its event log entries are never reached.
        If HttpContext.Current.User.Identity.IsAuthenticated Then
            If AdminRights(False) = False Then
                ReturnHTTPStatusCode403("PinPhraseAddQuestion")
                Return Nothing
            End If
        Else
            ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
            Return Nothing
        End If
        _log.AddText("Authentication OK", True)

        Try
            _log.AddText("Getting Global Settings", True)
            Dim gss As GlobalSettings = GetCoreGlobalSettings()

            _log.AddText("Calling PinPhraseAddQuestion(" & question & ")", True)
            ' The question is added to the settings object in memory and is persisted only by the
            ' Save below. If PinPhraseAddQuestion throws, Save is skipped and the catch reports
            ' the failure. How a duplicate question is treated is decided inside GlobalSettings.
            gss.PinPhraseAddQuestion(question)

            _log.AddText("Calling Save", True)
            gss.Save()

            _log.AddText("New question for PINphrase added successfully.", True)
            ' The success entry goes to the event log as Information, recording the caller
            ' identity and the client IP taken from the current request. It is written only after
            ' Save has returned without error.
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, "A web API call was completed successfully." & vbNewLine & _
                                                                   "API: PinPhraseAddQuestion" & vbNewLine & _
                                                                   "Data: " & question & vbNewLine & _
                                                                   "Identity: " & GetCurrentIdentityName() & vbNewLine & _
                                                                   "Client IP address: " & System.Web.HttpContext.Current.Request.UserHostAddress, EventLogEntryType.Information, 1670)
            _log.AddLineBlank()
            Return "New question for PINphrase added successfully: " & question
        Catch ex As Exception
            _log.AddText("An error occurred while the identity " & GetCurrentIdentityName() & " attempted to add a PINphrase question as follows:" & vbNewLine & _
                         "Question: " & question & vbNewLine & _
                         "Error: " & ex.ToString, True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, "An error occurred while the identity " & GetCurrentIdentityName() & " attempted to add a PINphrase question as follows:" & vbNewLine & _
                         "Question: " & question & vbNewLine & _
                         "Error: " & ex.Message, EventLogEntryType.Error, 4109)

            ' Errors from GetCoreGlobalSettings, PinPhraseAddQuestion or Save all end here, are
            ' logged with the question text, and are rethrown as a client-fault SoapException.
            Throw New SoapException("An error occurred calling PinPhraseAddQuestion. " & ex.Message, SoapException.ClientFaultCode)
        End Try
    End Function

    ''' <summary>
    ''' Replaces oldQuestion with newQuestion in the global settings question list, then saves. It
    ''' uses the same admin-only gate as PinPhraseAddQuestion.
    ''' </summary>
    <WebMethod()> _
    Public Function PinPhraseEditQuestion(ByVal oldQuestion As String, ByVal newQuestion As String) As String
        InitialiseLog()
        _log.AddHeader1("PinPhraseEditQuestion")
        _log.AddText("Received Values           oldQuestion: " & oldQuestion, True)
        _log.AddText("                          newQuestion: " & newQuestion, True)

        If VerifyNetworkConnection() = False Then Return Nothing

        ' Both checks run before authentication and outside the Try. An empty value therefore
        ' reaches the client as a raw ArgumentNullException ahead of any 401 or 403, and nothing
        ' is written to the event log.
        If String.IsNullOrEmpty(oldQuestion) Then Throw New ArgumentNullException("oldQuestion", "Value cannot be empty")
        If String.IsNullOrEmpty(newQuestion) Then Throw New ArgumentNullException("newQuestion", "Value cannot be empty")

        _log.AddText("Identity.Name: " & HttpContext.Current.User.Identity.Name, True)
        _log.AddText("Identity.IsAuthenticated: " & HttpContext.Current.User.Identity.IsAuthenticated, True)
        If HttpContext.Current.User.Identity.IsAuthenticated Then
            If AdminRights(False) = False Then   'modification of PIN phrase questions is an admin task - if AdminRights then unrestricted
                ReturnHTTPStatusCode403("PinPhraseEditQuestion")
                Return Nothing
            End If
        Else
            ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
            Return Nothing
        End If
        _log.AddText("Authentication OK", True)

        Try
            _log.AddText("Getting Global Settings", True)
            Dim gss As GlobalSettings = GetCoreGlobalSettings()

            _log.AddText("Calling PinPhraseEditQuestion(" & oldQuestion & ", " & newQuestion & ")", True)
            ' Whether an unknown oldQuestion counts as an error is decided by
            ' GlobalSettings.PinPhraseEditQuestion. If it throws, Save is skipped and the catch
            ' logs both the old and the new text.
            gss.PinPhraseEditQuestion(oldQuestion, newQuestion)

            _log.AddText("Calling Save", True)
            ' Nothing changes on disk until this Save. A failure here still reaches the catch, so
            ' no success entry is written.
            gss.Save()

            _log.AddText("Existing question for PINphrase updated successfully.", True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, "A web API call was completed successfully." & vbNewLine & _
                                                                    "API: PinPhraseEditQuestion" & vbNewLine & _
                                                                    "oldQuestion: " & oldQuestion & vbNewLine & _
                                                                    "newQuestion: " & newQuestion & vbNewLine & _
                                                                    "Identity: " & GetCurrentIdentityName() & vbNewLine & _
                                                                    "Client IP address: " & System.Web.HttpContext.Current.Request.UserHostAddress, EventLogEntryType.Information, 1111)
            _log.AddLineBlank()
            ' The reply echoes the new text, not the old one.
            Return "Existing question for PINphrase updated successfully: " & newQuestion
        Catch ex As Exception
            _log.AddText("An error occurred while the identity " & GetCurrentIdentityName() & " attempted to edit a PINphrase question as follows:" & vbNewLine & _
                         "Old question: " & oldQuestion & vbNewLine & _
                         "New question: " & newQuestion & vbNewLine & _
                         "Error: " & ex.ToString, True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, "An error occurred while the identity " & GetCurrentIdentityName() & " attempted to edit a PINphrase question as follows:" & vbNewLine & _
                         "Old question: " & oldQuestion & vbNewLine & _
                         "New question: " & newQuestion & vbNewLine & _
                         "Error: " & ex.Message, EventLogEntryType.Error, 4110)

            Throw New SoapException("An error occurred calling PinPhraseEditQuestion. " & ex.Message, SoapException.ClientFaultCode)
        End Try
    End Function

    ''' <summary>
    ''' Removes one question from the global settings list and saves, using the same admin-only
    ''' gate. Unlike the add and edit methods, it checks for an empty argument only after
    ''' authentication.
    ''' </summary>
    <WebMethod()> _
    Public Function PinPhraseRemoveQuestion(ByVal question As String) As String
        InitialiseLog()
        _log.AddHeader1("PinPhraseRemoveQuestion")
        _log.AddText("Received Values              question: " & question, True)

        If VerifyNetworkConnection() = False Then Return Nothing

        _log.AddText("Identity.Name: " & HttpContext.Current.User.Identity.Name, True)
        _log.AddText("Identity.IsAuthenticated: " & HttpContext.Current.User.Identity.IsAuthenticated, True)

        If HttpContext.Current.User.Identity.IsAuthenticated Then
            If AdminRights(False) = False Then   'modification of PIN phrase questions is an admin task - if AdminRights then unrestricted
                ReturnHTTPStatusCode403("PinPhraseRemoveQuestion")
                Return Nothing
            End If
        Else
            ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
            Return Nothing
        End If
        _log.AddText("Authentication OK", True)

        Try
            ' Because this check sits after the identity gate and inside the Try, an anonymous
            ' caller always gets 401 first. An empty question from an admin goes through the
            ' catch, is logged under event ID 4111, and is returned as a SoapException.
            If String.IsNullOrEmpty(question) Then Throw New ArgumentNullException("question", "Value cannot be empty")

            _log.AddText("Getting Global Settings", True)
            Dim gss As GlobalSettings = GetCoreGlobalSettings()

            _log.AddText("Calling PinPhraseRemoveQuestion(" & question & ")", True)
            ' The removal acts on the in-memory settings and is persisted by the Save that
            ' follows. What happens when the question is not in the list depends on
            ' GlobalSettings.PinPhraseRemoveQuestion.
            gss.PinPhraseRemoveQuestion(question)

            _log.AddText("Calling Save", True)
            gss.Save()

            _log.AddText("Question for PINphrase removed successfully: " & question, True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, "A web API call was completed successfully." & vbNewLine & _
                                                                    "API: PinPhraseRemoveQuestion" & vbNewLine & _
                                                                    "Data: " & question & vbNewLine & _
                                                                    "Identity: " & GetCurrentIdentityName() & vbNewLine & _
                                                                    "Client IP address: " & System.Web.HttpContext.Current.Request.UserHostAddress, EventLogEntryType.Information, 1699)
            _log.AddLineBlank()
            ' The reply echoes the question text that was removed.
            Return "Question for PINphrase removed successfully: " & question
        Catch ex As Exception
            _log.AddText("An error occurred while the identity " & GetCurrentIdentityName() & " attempted to remove a PINphrase question as follows:" & vbNewLine & _
                         "Question: " & question & vbNewLine & _
                         "Error: " & ex.ToString, True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, "An error occurred while the identity " & GetCurrentIdentityName() & " attempted to remove a PINphrase question as follows:" & vbNewLine & _
                         "Question: " & question & vbNewLine & _
                         "Error: " & ex.Message, EventLogEntryType.Error, 4111)

            Throw New SoapException("An error occurred calling PinPhraseRemoveQuestion. " & ex.Message, SoapException.ClientFaultCode)
        End Try
    End Function

#End Region

#Region " Token Hardware "

    ''' <summary>
    ''' Adds a new hardware token to a provided user account
    ''' </summary>
    <WebMethod()> _
    Public Function TokenHardwareAdd(ByVal accountName As String, ByVal enabled As Boolean, ByVal tokenType As TokenTypes, ByVal tokenId As String) As String
        InitialiseLog()
        _log.AddHeader1("TokenHardwareAdd")
        _log.AddText("Received Values           accountName: " & accountName, True)
        _log.AddText("                              enabled: " & enabled.ToString, True)
        _log.AddText("                            tokenType: " & tokenType.ToString, True)
        _log.AddText("                              tokenId: " & tokenId, True)

        If VerifyNetworkConnection() = False Then Return Nothing

        _log.AddText("Identity.Name: " & HttpContext.Current.User.Identity.Name, True)
        _log.AddText("Identity.IsAuthenticated: " & HttpContext.Current.User.Identity.IsAuthenticated, True)
        If HttpContext.Current.User.Identity.IsAuthenticated Then   'In user interface, a user can change their own token device if allowed in global settings
            ' The permission setting is read through Singleton.Instance().GetGlobalSettings(), not
            ' through GetCoreGlobalSettings, which the PIN phrase methods use.
            Dim gss As GlobalSettings = Singleton.Instance().GetGlobalSettings()
            ' CurrentUserRights is given the target account name before that name has been checked
            ' for empty. Its result only matters in combination with the setting on the next test.
            Dim allowChange As Boolean = CurrentUserRights(accountName)

            _log.AddText("User authenticated. HasCurrentUserRights: " & allowChange & ", AllowTokenDeviceChange: " & gss.SspAllowTokenDeviceChange, True)

            ' Self-service needs both flags to be True; with two Booleans already computed, And
            ' acts as a plain logical AND. Worked cases: CurrentUserRights True and
            ' SspAllowTokenDeviceChange True proceeds with no further check. CurrentUserRights
            ' True with the setting False, or the setting True with CurrentUserRights False, falls
            ' through to the admin-or-operator check, and only failing that gives 403.
            If (allowChange And gss.SspAllowTokenDeviceChange) = False Then
                _log.AddText("Checking admin rights instead.", True)
                If AdminOrOperatorRights(False) = False Then
                    ReturnHTTPStatusCode403("TokenHardwareAdd")
                    Return Nothing
                End If
            End If
        Else
            ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
            Return Nothing
        End If
        _log.AddText("Authentication OK", True)

        Try
            ' These checks run after the permission gate and inside the Try. An empty accountName
            ' or tokenId therefore reaches the client as a SoapException and is written to the
            ' event log with the failure details.
            If String.IsNullOrEmpty(accountName) Then Throw New ArgumentNullException("accountName", "Value cannot be empty")
            If String.IsNullOrEmpty(tokenId) Then Throw New ArgumentNullException("tokenId", "Value cannot be empty")
            ' In VB, comparing an enum to Nothing compares it to the enum's zero value. Any
            ' tokenType whose underlying value is 0 is rejected here, whatever that member is
            ' called.
            If tokenType = Nothing Then Throw New ArgumentException("An invalid value was provided for tokenType.", "tokenType")

            _log.AddText("Getting user", True)
            ' GetCoreUserProtected loads the account. Using disposes the User at End Using, even
            ' when AddTokenHardware or Save throws.
            Using user As User = GetCoreUserProtected(accountName)

                _log.AddText("Calling AddTokenHardware", True)
                ' The caller's enabled flag sets the new token's initial state, and the token is
                ' always registered as TokenRegistrationType.Manual by this method.
                user.AddTokenHardware(enabled, tokenType, tokenId, TokenRegistrationType.Manual, True)

                _log.AddText("Calling Save", True)
                ' Changes stay on the in-memory User until this Save. If Save throws, control
                ' jumps to the catch and no success entry is written.
                user.Save(False)
            End Using

            ' The success entries are written only after the Using block has closed, so they
            ' record a save that returned without error. Token.TokenToString renders the token
            ' type in readable form for both logs.
            _log.AddText("The identity " & GetCurrentIdentityName() & " modified the user account " & accountName & " as follows:" & vbNewLine & _
                            "Added Token Hardware: " & tokenId & vbNewLine & _
                            "Token type: " & Token.TokenToString(tokenType) & vbNewLine & _
                            "Token enabled: " & enabled.ToString, True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, "The identity " & GetCurrentIdentityName() & " modified the user account " & accountName & " as follows:" & vbNewLine & _
                            "Added Token Hardware: " & tokenId & vbNewLine & _
                            "Token type: " & Token.TokenToString(tokenType) & vbNewLine & _
                            "Token enabled: " & enabled.ToString, EventLogEntryType.Information, 1671)
            _log.AddLineBlank()
            ' Example reply: tokenId "T1" on account "acct1" gives "Token T1 added successfully to
            ' account acct1."
            Return "Token " & tokenId & " added successfully to account " & accountName & "."
        Catch ex As Exception
            _log.AddText("An error occurred while the identity " & GetCurrentIdentityName() & " attempted to modify the user account " & accountName & " as follows:" & vbNewLine & _
                         "Added Token Hardware: " & tokenId & vbNewLine & _
                         "Token type: " & Token.TokenToString(tokenType) & vbNewLine & _
                         "Token enabled: " & enabled.ToString & vbNewLine & _
                         "Error: " & ex.ToString, True)
            ' The failure entry repeats the requested token details, so a failed add can be
            ' matched against the inputs logged at the top.
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, "An error occurred while the identity " & GetCurrentIdentityName() & " attempted to modify the user account " & accountName & " as follows:" & vbNewLine & _
                         "Added Token Hardware: " & tokenId & vbNewLine & _
                         "Token type: " & Token.TokenToString(tokenType) & vbNewLine & _
                         "Token enabled: " & enabled.ToString & vbNewLine & _
                         "Error: " & ex.Message, EventLogEntryType.Error, 3671)

            Throw New SoapException("An error occurred calling TokenHardwareAdd. " & ex.Message, SoapException.ClientFaultCode)
        End Try
    End Function

    ''' <summary>
    ''' Removes hardware from a provided user account
    ''' </summary>
    <WebMethod()> _
    Public Function TokenHardwareRemove(ByVal accountName As String, ByVal tokenID As String) As String
        InitialiseLog()
        _log.AddHeader1("TokenHardwareAdd")
        _log.AddText("Received Values           accountName: " & accountName, True)
        _log.AddText("                              tokenId: " & tokenID, True)

        If VerifyNetworkConnection() = False Then Return Nothing

        _log.AddText("Identity.Name: " & HttpContext.Current.User.Identity.Name, True)
        _log.AddText("Identity.IsAuthenticated: " & HttpContext.Current.User.Identity.IsAuthenticated, True)
        ' The same self-service rule applies as in TokenHardwareAdd: a caller passes either with
        ' CurrentUserRights and SspAllowTokenDeviceChange both True, or with admin or operator
        ' rights.
        If HttpContext.Current.User.Identity.IsAuthenticated Then   'In user interface, a user can change their own token device if allowed in global settings
            Dim gss As GlobalSettings = Singleton.Instance().GetGlobalSettings()
            Dim allowChange As Boolean = CurrentUserRights(accountName)

            _log.AddText("User authenticated. HasCurrentUserRights: " & allowChange & ", AllowTokenDeviceChange: " & gss.SspAllowTokenDeviceChange, True)

            If (allowChange And gss.SspAllowTokenDeviceChange) = False Then
                _log.AddText("Checking admin rights instead.", True)
                If AdminOrOperatorRights(False) = False Then
                    ReturnHTTPStatusCode403("TokenHardwareRemove")
                    Return Nothing
                End If
            End If
        Else
            ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
            Return Nothing
        End If
        _log.AddText("Authentication OK", True)

        Try
            ' The argument checks sit inside the Try after the gate, so empty values are reported
            ' through the catch as a SoapException.
            If String.IsNullOrEmpty(accountName) Then Throw New ArgumentNullException("accountName", "Value cannot be empty")
            If String.IsNullOrEmpty(tokenID) Then Throw New ArgumentNullException("tokenId", "Value cannot be empty")

            _log.AddText("Getting user", True)
            Using user As User = GetCoreUserProtected(accountName)
                ' The account must exist before any change is attempted. A missing account becomes
                ' an ArgumentException, which the catch turns into a SoapException and logs under
                ' this method's error ID.
                If user.Exists = False Then Throw New ArgumentException("The specified user does not exist.")

                _log.AddText("Calling RemoveTokenHardware", True)
                ' How tokenID is matched to a stored token, and what happens when no token
                ' matches, is decided by User.RemoveTokenHardware. The change is kept only if the
                ' Save below succeeds.
                user.RemoveTokenHardware(tokenID)

                _log.AddText("Calling Save", True)
                user.Save(False)
            End Using

            _log.AddText("The identity " & GetCurrentIdentityName() & " modified the user account " & accountName & " as follows:" & vbNewLine & _
                            "Removed Token Hardware: " & tokenID, True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, "The identity " & GetCurrentIdentityName() & " modified the user account " & accountName & " as follows:" & vbNewLine & _
                            "Removed Token Hardware: " & tokenID, EventLogEntryType.Information, 1672)
            _log.AddLineBlank()
            ' The reply names both the token and the account, so a client can confirm which
            ' removal took effect.
            Return "Token " & tokenID & " removed successfully from account " & accountName & "."
        Catch ex As Exception
            _log.AddText("An error occurred while the identity " & GetCurrentIdentityName() & " attempted to modify the user account " & accountName & " as follows:" & vbNewLine & _
                         "Removed Token Hardware: " & tokenID & vbNewLine & _
                         "Error: " & ex.ToString, True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, "An error occurred while the identity " & GetCurrentIdentityName() & " attempted to modify the user account " & accountName & " as follows:" & vbNewLine & _
                         "Removed Token Hardware: " & tokenID & vbNewLine & _
                         "Error: " & ex.Message, EventLogEntryType.Error, 3672)

            Throw New SoapException("An error occurred calling TokenHardwareRemove. " & ex.Message, SoapException.ClientFaultCode)
        End Try
    End Function

    ''' <summary>
    ''' Enables or disables an existing token hardware on a provided user account
    ''' </summary>
    <WebMethod()> _
    Public Function TokenHardwareEnabled(ByVal accountName As String, ByVal enabled As Boolean, ByVal tokenID As String) As String
        ' Switches an existing hardware token on the account on or off. It uses the same gate as
        ' the add and remove methods, and checks that the account exists before changing it.
        InitialiseLog()
        _log.AddHeader1("TokenHardwareAdd")
        _log.AddText("Received Values           accountName: " & accountName, True)
        _log.AddText("                              enabled: " & enabled.ToString, True)
        _log.AddText("                              tokenId: " & tokenID, True)

        If VerifyNetworkConnection() = False Then Return Nothing

        _log.AddText("Identity.Name: " & HttpContext.Current.User.Identity.Name, True)
        _log.AddText("Identity.IsAuthenticated: " & HttpContext.Current.User.Identity.IsAuthenticated, True)

        If HttpContext.Current.User.Identity.IsAuthenticated Then   'In user interface, a user can change their own token device if allowed in global settings
            Dim gss As GlobalSettings = Singleton.Instance().GetGlobalSettings()
            Dim allowChange As Boolean = CurrentUserRights(accountName)

            _log.AddText("User authenticated. HasCurrentUserRights: " & allowChange & ", AllowTokenDeviceChange: " & gss.SspAllowTokenDeviceChange, True)

            ' If the self-service test fails, the caller still passes with admin or operator
            ' rights; otherwise the response is 403 and Nothing is returned.
            If (allowChange And gss.SspAllowTokenDeviceChange) = False Then
                _log.AddText("Checking admin rights instead.", True)
                If AdminOrOperatorRights(False) = False Then
                    ReturnHTTPStatusCode403("TokenHardwareEnabled")
                    Return Nothing
                End If
            End If
        Else
            ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
            Return Nothing
        End If
        _log.AddText("Authentication OK", True)

        Try
            ' As in the other token methods, empty arguments are rejected inside the Try, so they
            ' reach the client as a SoapException and are written to the event log.
            If String.IsNullOrEmpty(accountName) Then Throw New ArgumentNullException("accountName", "Value cannot be empty")
            If String.IsNullOrEmpty(tokenID) Then Throw New ArgumentNullException("tokenId", "Value cannot be empty")

            _log.AddText("Getting user", True)
            Using user As User = GetCoreUserProtected(accountName)
                ' A missing account is rejected before TokenHardwareEnabled is called, so nothing
                ' is saved for it.
                If user.Exists = False Then Throw New ArgumentException("The specified user does not exist.")

                _log.AddText("Calling TokenHardwareEnabled", True)
                ' The requested flag and token id are passed to User.TokenHardwareEnabled, and the
                ' same enabled value is echoed in the logs and in the reply.
                user.TokenHardwareEnabled(enabled, tokenID)

                _log.AddText("Calling Save", True)
                user.Save(False)
            End Using

            _log.AddText("The identity " & GetCurrentIdentityName() & " modified the user account " & accountName & " as follows:" & vbNewLine & _
                         "Updated Token Hardware: " & tokenID & vbNewLine & _
                         "Token enabled: " & enabled.ToString, True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, "The identity " & GetCurrentIdentityName() & " modified the user account " & accountName & " as follows:" & vbNewLine & _
                         "Updated Token Hardware: " & tokenID & vbNewLine & _
                         "Token enabled: " & enabled.ToString, EventLogEntryType.Information, 1673)
            _log.AddLineBlank()
            ' The reply wording follows the flag. For example, enabled False with tokenID "T1" on
            ' account "acct1" gives "Token T1 disabled successfully on account acct1."
            Return "Token " & tokenID & " " & If(enabled, "enabled", "disabled") & " successfully on account " & accountName & "."
        Catch ex As Exception
            _log.AddText("An error occurred while the identity " & GetCurrentIdentityName() & " attempted to modify the user account " & accountName & " as follows:" & vbNewLine & _
                         "Updated Token Hardware: " & tokenID & vbNewLine & _
                         "Token enabled: " & enabled.ToString & vbNewLine & _
                         "Error: " & ex.ToString, True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, "An error occurred while the identity " & GetCurrentIdentityName() & " attempted to modify the user account " & accountName & " as follows:" & vbNewLine & _
                         "Updated Token Hardware: " & tokenID & vbNewLine & _
                         "Token enabled: " & enabled.ToString & vbNewLine & _
                         "Error: " & ex.Message, EventLogEntryType.Error, 3673)

            ' Any failure in loading, updating or saving the user ends here and is rethrown as a
            ' client-fault SoapException carrying only the message text.
            Throw New SoapException("An error occurred calling TokenHardwareEnabled. " & ex.Message, SoapException.ClientFaultCode)
        End Try
    End Function

#End Region


End Class
