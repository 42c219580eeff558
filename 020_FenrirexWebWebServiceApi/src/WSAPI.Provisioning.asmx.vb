Imports System.Web.Services
Imports Fenrirex.Common
Imports Fenrirex.PasswordSecurity
Imports Fenrirex.Core
Imports Fenrirex.Core.EventLogs
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Diagnostics
Imports System.IO
Imports System.Linq
Imports System.Xml.Linq


Partial Public Class WSAPI
    Inherits System.Web.Services.WebService


#Region "MFA Specific WebMethods"

    ''' <summary>
    ''' Changes the PINgrid pattern (MIP) and grid size of an already provisioned account. Two kinds
    ''' of caller are accepted: an authenticated identity that has admin/operator rights or rights
    ''' over the account, or an anonymous caller that sends the account's current pattern in
    ''' currentMIP. It returns a success string, Nothing after setting an HTTP status, or raises a
    ''' SoapException with the client fault code.
    ''' </summary>
    <WebMethod()> _
    Public Function PinGridChangeMIP(accountName As String, gridSize As Integer, MIP As String, currentMIP As String) As String
        InitialiseLog()

        ' Stays empty until the arguments have been checked, so a failure in validation logs "MIP:
        ' " with nothing after it rather than the pattern.
        Dim MIPlog As String = String.Empty
        _log.AddHeader1("PinGridChangeMIP")

        _log.AddText("Received Values           accountName: " & accountName, True)
        _log.AddText("                             gridSize: " & gridSize, True)
        _log.AddText("                                  MIP: " & Logfile.FormatPassword(MIP, ""), True)

        ' When the network check fails the method returns Nothing before any identity or argument
        ' is examined.
        If Not VerifyNetworkConnection() Then
            Return Nothing
        End If

        _log.AddText(String.Format("Identity.Name: {0}", System.Web.HttpContext.Current.User.Identity.Name), True)
        _log.AddText(String.Format("Identity.IsAuthenticated: {0}", System.Web.HttpContext.Current.User.Identity.IsAuthenticated), True)

        ' An anonymous caller (the desktop agent) proves the account with its current pattern.
        Dim anonymous As Boolean = Not System.Web.HttpContext.Current.User.Identity.IsAuthenticated
        ' Only two cases get in: an authenticated caller, whatever currentMIP holds, or an
        ' anonymous caller with a non-empty currentMIP. An anonymous call with currentMIP empty or
        ' Nothing skips the whole block and ends in the 401 at the bottom.
        If Not anonymous OrElse Not String.IsNullOrEmpty(currentMIP) Then
            ' Anonymous callers are never admin, and AndAlso keeps AdminOrOperatorRights from
            ' being called for them.
            Dim admin As Boolean = Not anonymous AndAlso AdminOrOperatorRights(False)
            ' Anonymous callers pass here unconditionally; their proof comes later, when
            ' currentMIP is compared with the stored pattern. An authenticated caller without
            ' admin/operator rights must hold rights over accountName itself.
            If admin OrElse anonymous OrElse CurrentUserRights(accountName) Then
                _log.AddText("Authentication OK", True)

                ' Validation failures below throw ArgumentException types, not
                ' ApplicationException. They therefore land in the general catch and are written
                ' to the event log with id 3698.
                Try
                    If String.IsNullOrEmpty(accountName) Then
                        Throw New ArgumentNullException("accountName", "Value cannot be empty")
                    End If

                    ' Only 6 and 8 pass, as in a 6x6 or 8x8 grid. A gridSize of 7 throws, and the
                    ' client gets "An error occurred calling PinGridChangeMIP. " followed by the
                    ' exception message.
                    If Not (gridSize = 6 Or gridSize = 8) Then
                        Throw New ArgumentException("Value must be 6 or 8", "gridSize")
                    End If

                    If String.IsNullOrEmpty(MIP) Then
                        Throw New ArgumentNullException("MIP", "Value cannot be empty")
                    End If

                    ' Commas are stripped before masking, so an MIP sent as "1,5,9" is formatted
                    ' from "159". From here on the success and error messages carry this masked
                    ' form.
                    MIPlog = Logfile.FormatPassword(MIP.Replace(",", ""), "")

                    _log.AddText("Getting user", True)
                    ' The Using block disposes the user on every exit, including the early Return
                    ' after the 403 and any exception thrown inside.
                    Using user As User = GetCoreUserProtected(accountName)
                        If Not user.Exists Then
                            Throw New System.ApplicationException("Unable to change PINgrid MIP. The specified user account does not exist.")
                        End If

                        ' These ApplicationExceptions go to the ApplicationException catch. There
                        ' they are only written to the file log, and their bare message goes to
                        ' the client.
                        If Not user.PinGridProvisioned Then
                            Throw New System.ApplicationException("The account must be provisioned before a Pattern can be changed.")
                        End If
                        ' The stored pattern must equal currentMIP exactly as sent, with no comma
                        ' stripping. A mismatch yields 403 and Nothing, not a SOAP fault.
                        ' Authenticated callers skip this comparison.
                        If anonymous AndAlso user.PinGridMIP <> currentMIP Then
                            ReturnHTTPStatusCode(403, "The current pattern is not correct.")
                            Return Nothing
                        End If
                        ' The grid size is assigned before SetPinGridMIP and Save, so the user
                        ' object holds the new size and the new pattern together when it is saved.
                        user.PinGridMatrixNumberOfSquares = gridSize

                        _log.AddText("Calling SetPinGridMIP", True)
                        ' The second argument is True only for an authenticated caller with
                        ' admin/operator rights. It is False for account owners and for anonymous
                        ' callers.
                        user.SetPinGridMIP(MIP, admin)

                        _log.AddText("Calling Save", True)
                        user.Save(False)
                    End Using

                    ' The same text goes to the file log and to the event log; event id 1698 is
                    ' paired with 3698 in the general error path.
                    _log.AddText(String.Format("The identity {0} changed the PINgrid MIP for the user account {1} as follows:{2}", GetCurrentIdentityName(), accountName, vbCrLf) & _
                                 String.Format("Grid Size: {0}X{1}{2}MIP: {3}", gridSize, gridSize, vbCrLf, MIPlog), True)
                    EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} changed the PINgrid MIP for the user account {1} as follows:{2}", GetCurrentIdentityName(), accountName, vbCrLf) & _
                                        String.Format("Grid Size: {0}X{1}{2}MIP: {3}", gridSize, gridSize, vbCrLf, MIPlog), EventLogEntryType.Information, 1698)
                    _log.AddText("PINgrid change MIP completed successfully.", True)
                    _log.AddLineBlank()
                    Return String.Format("User account {0} provisioned for PINgrid successfully.", accountName)
                Catch uac As ApplicationException
                    ' The ApplicationException path writes only to the file log, with full
                    ' exception detail. It adds no event log entry and passes uac.Message to the
                    ' client without a prefix.
                    _log.AddText("An application exception occurred while the identity " & GetCurrentIdentityName() & " attempted to change the PINgrid MIP for the user account " & _
                                 accountName & " as follows:" + vbCrLf & _
                                 "Grid Size: " & gridSize.ToString & "X" & gridSize.ToString & vbCrLf & _
                                 "MIP: " & MIPlog & vbCrLf & _
                                 "Error: " + uac.ToString, True)
                    _log.AddLineBlank()
                    Throw New SoapException(uac.Message, SoapException.ClientFaultCode)
                Catch ex As Exception
                    ' The event log gets only ex.Message, while the file log below records the
                    ' full exception text including the stack.
                    EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, "An error occurred while the identity " & GetCurrentIdentityName() & " attempted to change the PINgrid MIP for the user account " & _
                                        accountName & " as follows:" + vbCrLf & _
                                        "Grid Size: " & gridSize.ToString & "X" & gridSize.ToString & vbCrLf & _
                                        "MIP: " & MIPlog & vbCrLf & _
                                        "Error: " + ex.Message, EventLogEntryType.Error, 3698)
                    _log.AddText("An error occurred while the identity " & GetCurrentIdentityName() & " attempted to change the PINgrid MIP for the user account " & _
                                 accountName & " as follows:" + vbCrLf & _
                                 "Grid Size: " & gridSize.ToString & "X" & gridSize.ToString & vbCrLf & _
                                 "MIP: " & MIPlog & vbCrLf & _
                                 String.Format("Error: {0}", ex), True)
                    _log.AddLineBlank()
                    ' Every other failure, argument checks included, reaches the client as a
                    ' client-fault SoapException whose message is prefixed with the method name.
                    Throw New SoapException("An error occurred calling PinGridChangeMIP. " + ex.Message, SoapException.ClientFaultCode)
                End Try
            Else
                ' An authenticated caller who is neither admin/operator nor holder of rights over
                ' the account gets a 403 and Nothing.
                ReturnHTTPStatusCode403("PinGridChangeMIP")
                Return Nothing
            End If
        End If

        ' Reached only when the caller is anonymous and sent no currentMIP, because every path
        ' inside the block above returns or throws.
        ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
        Return Nothing
    End Function

    ''' <summary>
    ''' Provisions an account for PINgrid with a grid size, a pattern and an override flag. Only an
    ''' authenticated identity with AdminRights may call it. Arguments are checked here and the work
    ''' is handed to User.PinGridProvision; every failure, ApplicationException included, goes
    ''' through one catch that writes both logs.
    ''' </summary>
    <WebMethod()> _
    Public Function PinGridProvision(accountName As String, gridSize As Integer, MIP As String, OverrideRestrictions As Boolean) As String
        InitialiseLog()

        ' Stays empty until validation passes, so argument errors are logged with an empty MIP.
        Dim MIPlog As String = String.Empty
        _log.AddHeader1("PinGridProvision")

        _log.AddText("Received Values           accountName: " & accountName, True)
        _log.AddText("                             gridSize: " & gridSize.ToString, True)
        _log.AddText("                                  MIP: " & Logfile.FormatPassword(MIP, ""), True)
        _log.AddText("                 OverrideRestrictions: " & OverrideRestrictions.ToString, True)

        ' Returns Nothing before any authentication when the network check fails.
        If Not VerifyNetworkConnection() Then
            Return Nothing
        End If

        _log.AddText(String.Format("Identity.Name: {0}", System.Web.HttpContext.Current.User.Identity.Name), True)
        _log.AddText(String.Format("Identity.IsAuthenticated: {0}", System.Web.HttpContext.Current.User.Identity.IsAuthenticated), True)

        ' An unauthenticated caller falls past this block to the 401 at the end of the method.
        If System.Web.HttpContext.Current.User.Identity.IsAuthenticated Then
            ' Requires AdminRights, with no owner or operator alternative, unlike
            ' PinGridChangeMIP.
            If AdminRights(False) Then
                _log.AddText("Authentication OK", True)

                Try
                    If String.IsNullOrEmpty(accountName) Then
                        Throw New ArgumentNullException("accountName", "Value cannot be empty")
                    End If

                    ' Same 6 or 8 rule as PinGridChangeMIP; any other value becomes a SOAP fault
                    ' through the catch below.
                    If Not (gridSize = 6 Or gridSize = 8) Then
                        Throw New ArgumentException("Value must be 6 or 8", "gridSize")
                    End If

                    If String.IsNullOrEmpty(MIP) Then
                        Throw New ArgumentNullException("MIP", "Value cannot be empty")
                    End If

                    ' Commas are removed before masking, so "2,4,6" is formatted from "246" in
                    ' every later message.
                    MIPlog = Logfile.FormatPassword(MIP.Replace(",", ""), "")

                    _log.AddText("Getting user", True)
                    ' No Exists or provisioned check is made here; the user object goes straight
                    ' to PinGridProvision, and it is disposed before the success messages are
                    ' written.
                    Using user As User = GetCoreUserProtected(accountName)
                        _log.AddText("Calling PinGridProvision", True)
                        ' OverrideRestrictions is passed through unchanged, and it is recorded in
                        ' the success and error messages.
                        user.PinGridProvision(gridSize, MIP, OverrideRestrictions)
                    End Using

                    _log.AddText("The identity " & GetCurrentIdentityName() & " provisioned the user account " & _
                                 accountName & " for PINgrid as follows:" + vbCrLf & _
                                 "Grid Size: " & gridSize.ToString & "X" & gridSize.ToString & vbCrLf & _
                                 "MIP: " & MIPlog & vbCrLf & _
                                 "Override Restrictions: " & OverrideRestrictions.ToString, True)
                    ' Success is recorded with event id 1674; the matching error id is 3674.
                    EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, "The identity " & GetCurrentIdentityName() & " provisioned the user account " & _
                                        accountName & " for PINgrid as follows:" + vbCrLf & _
                                        "Grid Size: " & gridSize.ToString & "X" & gridSize.ToString & vbCrLf & _
                                        "MIP: " & MIPlog & vbCrLf & _
                                        "Override Restrictions: " & OverrideRestrictions.ToString, EventLogEntryType.Information, 1674)
                    _log.AddLineBlank()
                    Return String.Format("User account {0} provisioned for PINgrid successfully.", accountName)
                Catch ex As Exception
                    ' A single catch handles every exception type. The file log gets the full
                    ' exception and the event log gets only ex.Message.
                    _log.AddText("An error occurred while the identity " & GetCurrentIdentityName() & " attempted to provision the user account " & _
                                 accountName & " for PINgrid as follows:" + vbCrLf & _
                                 "Grid Size: " & gridSize.ToString & "X" & gridSize.ToString & vbCrLf & _
                                 "MIP: " & MIPlog & vbCrLf & _
                                 "Override Restrictions: " & OverrideRestrictions.ToString & vbCrLf & _
                                 String.Format("Error: {0}", ex), True)
                    EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, "An error occurred while the identity " & GetCurrentIdentityName() & " attempted to provision the user account " & _
                                        accountName & " for PINgrid as follows:" + vbCrLf & _
                                        "Grid Size: " & gridSize.ToString & "X" & gridSize.ToString & vbCrLf & _
                                        "MIP: " & MIPlog & vbCrLf & _
                                        "Override Restrictions: " & OverrideRestrictions.ToString & vbCrLf & _
                                        "Error: " + ex.Message, EventLogEntryType.Error, 3674)
                    ' The client sees the method name followed by the original message, as a
                    ' client-fault SoapException.
                    Throw New SoapException("An error occurred calling PinGridProvision. " + ex.Message, SoapException.ClientFaultCode)
                End Try
            Else
                ' An authenticated caller without AdminRights gets 403 and Nothing.
                ReturnHTTPStatusCode403("PinGridProvision")
                Return Nothing
            End If
        End If

        ' Only unauthenticated callers get here, because the authenticated branch always returns
        ' or throws.
        ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
        Return Nothing
    End Function

    ''' <summary>
    ''' Provisions an account for PINphrase with a code word and an OTP code length. The caller must
    ''' be authenticated with AdminRights. The code word is masked by Logfile.FormatPassword
    ''' wherever it is logged.
    ''' </summary>
    <WebMethod()> _
    Public Function PinPhraseProvision(accountName As String, codeWord As String, OTPcodeLength As Integer) As String
        InitialiseLog()

        _log.AddHeader1("PinPhraseProvision")

        _log.AddText("Received Values           accountName: " & accountName, True)
        ' The code word is masked in every log line in this method, including the success and
        ' error messages.
        _log.AddText("                             codeWord: " & Logfile.FormatPassword(codeWord, ""), True)
        _log.AddText("                        OTPcodeLength: " & OTPcodeLength, True)

        If Not VerifyNetworkConnection() Then
            Return Nothing
        End If

        _log.AddText(String.Format("Identity.Name: {0}", System.Web.HttpContext.Current.User.Identity.Name), True)
        _log.AddText(String.Format("Identity.IsAuthenticated: {0}", System.Web.HttpContext.Current.User.Identity.IsAuthenticated), True)

        If System.Web.HttpContext.Current.User.Identity.IsAuthenticated Then
            If AdminRights(False) Then
                _log.AddText("Authentication OK", True)

                Try
                    If String.IsNullOrEmpty(accountName) Then
                        Throw New ArgumentNullException("accountName", "Value cannot be empty")
                    End If

                    If String.IsNullOrEmpty(codeWord) Then
                        Throw New ArgumentNullException("codeWord", "Value cannot be empty")
                    End If

                    ' 0 is accepted, which the message describes as full answers, and so is any
                    ' value from 3 to 10 inclusive. For example, 0, 3 and 10 pass, while 1, 2 and
                    ' 11 throw ArgumentException and end as a SOAP fault.
                    If Not (OTPcodeLength = 0 Or (OTPcodeLength >= 3 And OTPcodeLength <= 10)) Then
                        Throw New ArgumentException("Value must be 0 for full answers or between 3 and 10", "OTPcodeLength")
                    End If

                    _log.AddText("Getting user", True)
                    ' The user is disposed at End Using, before the success messages are built;
                    ' those messages use only the arguments and the current identity.
                    Using user As User = GetCoreUserProtected(accountName)
                        _log.AddText("Calling PinPhraseProvision", True)
                        user.PinPhraseProvision(codeWord, OTPcodeLength)
                    End Using

                    _log.AddText("The identity " & GetCurrentIdentityName() & " provisioned the user account " & _
                                 accountName & " for PINphrase as follows:" + vbCrLf & _
                                 "Code Word: " & Logfile.FormatPassword(codeWord, "") & vbCrLf & _
                                 "OTP Code Length: " & OTPcodeLength, True)
                    ' Event id 1675 marks success here; 3675 marks failure.
                    EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, "The identity " & GetCurrentIdentityName() & " provisioned the user account " & _
                                        accountName & " for PINphrase as follows:" + vbCrLf & _
                                        "Code Word: " & Logfile.FormatPassword(codeWord, "") & vbCrLf & _
                                        "OTP Code Length: " & OTPcodeLength, EventLogEntryType.Information, 1675)
                    _log.AddLineBlank()
                    Return String.Format("User account {0} provisioned for PINphrase successfully.", accountName)
                Catch ex As Exception
                    ' Every exception type is handled here. The file log holds the full exception
                    ' and the event log only ex.Message.
                    _log.AddText("An error occurred while the identity " & GetCurrentIdentityName() & " attempted to provision the user account " & _
                                 accountName & " for PINphrase as follows:" + vbCrLf & _
                                 "Code Word: " & Logfile.FormatPassword(codeWord, "") & vbCrLf & _
                                 "OTP Code Length: " & OTPcodeLength & vbCrLf & _
                                 String.Format("Error: {0}", ex), True)
                    EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, "An error occurred while the identity " & GetCurrentIdentityName() & " attempted to provision the user account " & _
                                        accountName & " for PINphrase as follows:" + vbCrLf & _
                                        "Code Word: " & Logfile.FormatPassword(codeWord, "") & vbCrLf & _
                                        "OTP Code Length: " & OTPcodeLength & vbCrLf & _
                                        "Error: " + ex.Message, EventLogEntryType.Error, 3675)
                    ' Wrapped as a client fault with the method name prefixed to the original
                    ' message.
                    Throw New SoapException("An error occurred calling PinPhraseProvision. " + ex.Message, SoapException.ClientFaultCode)
                End Try
            Else
                ' Authenticated but without AdminRights: 403 and Nothing.
                ReturnHTTPStatusCode403("PinPhraseProvision")
                Return Nothing
            End If
        End If

        ' Reached only for unauthenticated callers.
        ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
        Return Nothing
    End Function

    ''' <summary>
    ''' Provisions an account for PINpass with a PIN, a flag saying whether that PIN is the AD
    ''' password, and an OTP code length. The caller must be authenticated with AdminRights. The
    ''' rights check, argument validation, delegation to the user object and paired logging follow
    ''' the same pattern as the other provisioning methods.
    ''' </summary>
    <WebMethod()> _
    Public Function PinPassProvision(accountName As String, PIN As String, PINisADpassword As Boolean, OTPcodeLength As Integer) As String
        InitialiseLog()

        ' The PIN is masked once, up front, so every log line, including the received-values block
        ' and the error path, uses the masked form.
        Dim PINlog As String = Logfile.FormatPassword(PIN, "")
        _log.AddHeader1("PinPassProvision")

        _log.AddText("Received Values           accountName: " & accountName, True)
        _log.AddText("                                  PIN: " & PINlog, True)
        _log.AddText("                      PINisADpassword: " & PINisADpassword, True)
        _log.AddText("                        OTPcodeLength: " & OTPcodeLength, True)

        If Not VerifyNetworkConnection() Then
            Return Nothing
        End If

        _log.AddText(String.Format("Identity.Name: {0}", System.Web.HttpContext.Current.User.Identity.Name), True)
        _log.AddText(String.Format("Identity.IsAuthenticated: {0}", System.Web.HttpContext.Current.User.Identity.IsAuthenticated), True)

        If System.Web.HttpContext.Current.User.Identity.IsAuthenticated Then
            If AdminRights(False) Then
                _log.AddText("Authentication OK", True)

                Try
                    If String.IsNullOrEmpty(accountName) Then
                        Throw New ArgumentNullException("accountName", "Value cannot be empty")
                    End If

                    ' Only 6, 7 or 8 are accepted, a narrower set than PinPhraseProvision allows.
                    ' A value of 0 or 9 throws, for example.
                    If Not (OTPcodeLength = 6 Or OTPcodeLength = 7 Or OTPcodeLength = 8) Then
                        Throw New ArgumentException("Value must be 6, 7 or 8", "OTPcodeLength")
                    End If

                    _log.AddText("Getting user", True)
                    ' PIN and PINisADpassword are handed to the user object as received.
                    Using user As User = GetCoreUserProtected(accountName)
                        _log.AddText("Calling PinPassProvision", True)
                        user.PinPassProvision(PIN, PINisADpassword, OTPcodeLength)
                    End Using

                    _log.AddText("The identity " & GetCurrentIdentityName() & " provisioned the user account " & _
                                 accountName & " for PINpass as follows:" + vbCrLf & _
                                 "PIN: " & PINlog & vbCrLf & _
                                 "PIN is AD password: " & PINisADpassword.ToString & vbCrLf & _
                                 "OTP Code Length: " & OTPcodeLength, True)
                    ' Event ids 1676 for success and 3676 for failure.
                    EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, "The identity " & GetCurrentIdentityName() & " provisioned the user account " & _
                                        accountName & " for PINpass as follows:" + vbCrLf & _
                                        "PIN: " & PINlog & vbCrLf & _
                                        "PIN is AD password: " & PINisADpassword.ToString & vbCrLf & _
                                        "OTP Code Length: " & OTPcodeLength, EventLogEntryType.Information, 1676)
                    _log.AddLineBlank()
                    Return String.Format("User account {0} provisioned for PINpass successfully.", accountName)
                Catch ex As Exception
                    ' The file log records the full exception, while the event log entry below
                    ' records ex.Message.
                    _log.AddText("An error occurred while the identity " & GetCurrentIdentityName() & " attempted to provision the user account " & _
                                 accountName & " for PINpass as follows:" + vbCrLf & _
                                 "PIN: " & PINlog & vbCrLf & _
                                 "PIN is AD password: " & PINisADpassword.ToString & vbCrLf & _
                                 "OTP Code Length: " & OTPcodeLength & vbCrLf & _
                                 String.Format("Error: {0}", ex), True)
                    EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, "An error occurred while the identity " & GetCurrentIdentityName() & " attempted to provision the user account " & _
                                        accountName & " for PINpass as follows:" + vbCrLf & _
                                        "PIN: " & PINlog & vbCrLf & _
                                        "PIN is AD password: " & PINisADpassword.ToString & vbCrLf & _
                                        "OTP Code Length: " & OTPcodeLength & vbCrLf & _
                                        "Error: " + ex.Message, EventLogEntryType.Error, 3676)
                    ' The client receives a client-fault SoapException naming the method, followed
                    ' by the original message.
                    Throw New SoapException("An error occurred calling PinPassProvision. " + ex.Message, SoapException.ClientFaultCode)
                End Try
            Else
                ' Authenticated without AdminRights: 403 and Nothing.
                ReturnHTTPStatusCode403("PinPassProvision")
                Return Nothing
            End If
        End If

        ' Only unauthenticated callers arrive here.
        ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
        Return Nothing
    End Function

    ''' <summary>
    ''' Stores a plaintext AD password in the online password vault for an account. Any of three
    ''' kinds of authenticated caller may do this: enterprise domain controller, the account owner,
    ''' or an admin. The vault must be enabled globally. An account without a user record is
    ''' answered with an informational string rather than an error.
    ''' </summary>
    <WebMethod()> _
    Public Function SetOnlineVaultAdPassword(accountName As String, plainTextPassword As String) As String
        'Called by admin tool - permitted if MFA enabled and also password vault online password enabled and allow overwrite
        'Called by local agent - if password change on MFA account detected and password vault online password enabled
        'Called by SPP domain controller agent - if password change on non-MFA account detected and password vault online password enabled
        InitialiseLog()

        _log.AddHeader1("SetOnlineVaultAdPassword")

        _log.AddText("Received Values           accountName: " & accountName, True)
        _log.AddText("                    plainTextPassword: " & Logfile.FormatPassword(plainTextPassword, ""), True)

        If Not VerifyNetworkConnection() Then
            Return Nothing
        End If

        ' These checks run after the network check but before authentication, and they sit outside
        ' the Try. They therefore escape as raw ArgumentNullExceptions, without logging and
        ' without the SoapException wrapping used below.
        If String.IsNullOrEmpty(accountName) Then Throw New ArgumentNullException("accountName", "Value cannot be empty")
        If String.IsNullOrEmpty(plainTextPassword) Then Throw New ArgumentNullException("plainTextPassword", "Value cannot be empty")

        _log.AddText(String.Format("Identity.Name: {0}", System.Web.HttpContext.Current.User.Identity.Name), True)
        _log.AddText(String.Format("Identity.IsAuthenticated: {0}", System.Web.HttpContext.Current.User.Identity.IsAuthenticated), True)

        If System.Web.HttpContext.Current.User.Identity.IsAuthenticated Then
            ' OrElse evaluates the checks in order, so the domain-controller check is tried first
            ' and AdminRights only when the other two fail.
            If EnterpriseDomainControllerRights(False) OrElse CurrentUserRights(accountName) OrElse AdminRights(False) Then
                ' is password vault online password enabled
                'is MFA account

                _log.AddText("Authentication OK", True)

                Try
                    ' The global PasswordVaultEnabled setting is read on each call, and nothing is
                    ' written for the user while it is off.
                    Dim globalSettings As GlobalSettings = GetCoreGlobalSettings()
                    _log.AddText(String.Format("PasswordVaultEnabled: {0}", globalSettings.PasswordVaultEnabled), True)

                    ' This ApplicationException has no dedicated catch, so it goes to the general
                    ' catch and event id 3655. The client sees "An error occurred calling
                    ' SetOnlineVaultAdPassword. " followed by this message.
                    If Not globalSettings.PasswordVaultEnabled Then
                        _log.AddText("The Password Vault is currently disabled so passwords cannot be saved.", True)
                        Throw New System.ApplicationException("The Password Vault is currently disabled so passwords cannot be saved.")
                    End If

                    _log.AddText("Getting user", True)
                    Using user As User = GetCoreUserProtected(accountName)
                        _log.AddText(String.Format("MFA User Exists: {0}", user.Exists), True)
                        ' A missing user is not an error here. The method returns a normal string
                        ' saying the vault was not updated, and writes no event log entry.
                        If user.Exists Then
                            _log.AddText("Calling SetOnlineVaultAdPassword(" & Logfile.FormatPassword(plainTextPassword, "") & ", True)", True)
                            user.SetOnlineVaultAdPassword(plainTextPassword, False)

                            _log.AddText(String.Format("The identity {0} updated the Online Vault Password for the account {1}.", GetCurrentIdentityName(), accountName), True)
                            ' Success event id 1655; the failure ids are 3652 for cryptographic
                            ' errors and 3655 for all others.
                            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} updated the Online Vault Password for the account {1}.{2}", GetCurrentIdentityName(), accountName, vbCrLf), EventLogEntryType.Information, 1655)
                            _log.AddLineBlank()
                            Return String.Format("Fenrirex Server Password Vault for user account {0} set successfully.", accountName)
                        Else
                            _log.AddLineBlank()
                            Return String.Format("Fenrirex Server Password Vault was not updated for the account {0} as it is not an MFA user account.", accountName)
                        End If
                    End Using
                Catch cryptEx As System.Security.Cryptography.CryptographicException
                    ' Declared before the general catch so it wins. The file log keeps the full
                    ' CryptographicException, while the event log and the client get fixed
                    ' key-pair/certificate mismatch text instead of the exception's message.
                    _log.AddText(String.Format("A Cryptographic error occurred while the identity {0} attempted to update the Online Vault Password on the account {1}.{2}Error: {3}", GetCurrentIdentityName(), accountName, vbCrLf, cryptEx), True)
                    _log.AddLineBlank()
                    EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("A Cryptographic error occurred while the identity {0} attempted to update the Online Vault Password on the account {1}.{2}Error: Key pair or certificate mismatch.{3}", GetCurrentIdentityName(), accountName, vbCrLf, vbCrLf), EventLogEntryType.Error, 3652)
                    Throw New SoapException("A Cryptographic key pair or certificate mismatch error occurred calling SetOnlineVaultAdPassword.", SoapException.ClientFaultCode)
                Catch ex As Exception
                    ' Every remaining failure, the disabled vault included, is logged here with
                    ' the full exception in the file log and ex.Message in the event log.
                    _log.AddText(String.Format("An error occurred while the identity {0} attempted to update the Online Vault Password on the account {1}.{2}Error: {3}", GetCurrentIdentityName(), accountName, vbCrLf, ex), True)
                    _log.AddLineBlank()
                    EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred while the identity {0} attempted to update the Online Vault Password on the account {1}.{2}Error: {3}{4}", GetCurrentIdentityName(), accountName, vbCrLf, ex.Message, vbCrLf), EventLogEntryType.Error, 3655)
                    Throw New SoapException(String.Format("An error occurred calling SetOnlineVaultAdPassword. {0}", ex.Message), SoapException.ClientFaultCode)
                End Try
            Else
                ' Authenticated but holding none of the three rights: 403 and Nothing.
                ReturnHTTPStatusCode403("SetOnlineVaultAdPassword")
                Return Nothing
            End If
        End If

        ' Reached only for unauthenticated callers, since the authenticated branch always returns
        ' or throws.
        ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Changes an account's Active Directory password from a supplied old password to a new one.
    ''' Unlike the other methods in this class, it reads no identity and makes no rights check
    ''' before the change. The caller's old password goes to ChangeAdPassword together with the new
    ''' one.
    ''' </summary>
    <WebMethod()> _
    Public Function ChangeADpassword(accountName As String, oldADPassword As String, newADpassword As String) As String
        'Called when receive fenrirex_auth_changepw request.
        'Via SSO Agent & SSO Pass-Thru Host
        InitialiseLog()

        _log.AddHeader1("ChangeADpassword")

        _log.AddText("Received Values           accountName: " & accountName, True)
        _log.AddText("                        oldADPassword: " & Logfile.FormatPassword(oldADPassword, ""), True)
        _log.AddText("                        newADpassword: " & Logfile.FormatPassword(newADpassword, ""), True)

        If Not VerifyNetworkConnection() Then
            Return Nothing
        End If

        ' Empty arguments throw plain ArgumentNullExceptions outside the Try, so they are neither
        ' logged as errors nor wrapped in a SoapException.
        If String.IsNullOrEmpty(accountName) Then Throw New ArgumentNullException("accountName", "Value cannot be empty")
        If String.IsNullOrEmpty(oldADPassword) Then Throw New ArgumentNullException("oldADPassword", "Value cannot be empty")
        If String.IsNullOrEmpty(newADpassword) Then Throw New ArgumentNullException("newADpassword", "Value cannot be empty")

        Try
            _log.AddText("Creating user", True)
            ' GetCoreUserBasic is used here, and the result is held in a plain variable rather
            ' than in a Using block.
            Dim user As Fenrirex.Core.User = GetCoreUserBasic(accountName)
            ' ExistsAD is checked rather than Exists, so the account must be present in AD, not
            ' necessarily as a user record. The ApplicationException becomes a SOAP fault through
            ' the single catch below.
            If Not user.ExistsAD Then
                Throw New System.ApplicationException("Unable to set the AD password as the specified user account does not exist in AD.")
            End If

            _log.AddText(String.Format("Calling ChangeADpassword({0}, True)", Logfile.FormatPassword(newADpassword, "")), True)
            ' Both passwords are passed; the log line above records only the masked new password.
            user.ChangeAdPassword(oldADPassword, newADpassword)

            _log.AddText(String.Format("The identity {0} changed the Active Directory password for the account {1}.", GetCurrentIdentityName(), accountName), True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} changed the Active Directory password for the account {1}.", GetCurrentIdentityName(), accountName), EventLogEntryType.Information, 1652)
            _log.AddLineBlank()
            Return String.Format("Password for Active Directory account {0} changed successfully.", accountName)
        Catch ex As System.Exception
            ' One catch for all failures. The file log gets the full exception, the event log gets
            ' ex.Message with id 3650, and the client gets a client-fault SoapException.
            _log.AddText(String.Format("An error occurred while the identity {0} attempted to change the Active Directory password on the account {1}.{2}Error: {3}", GetCurrentIdentityName(), accountName, vbCrLf, ex), True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred while the identity {0} attempted to change the Active Directory password on the account {1}.{2}Error: {3}", GetCurrentIdentityName(), accountName, vbCrLf, ex.Message), EventLogEntryType.Error, 3650)
            Throw New SoapException(String.Format("An error occurred calling ChangeADpassword. {0}", ex.Message), SoapException.ClientFaultCode)
        End Try
    End Function

    ''' <summary>
    ''' Sets (resets) an account's Active Directory password without needing the old one. The caller
    ''' must be authenticated and hold either rights over that account or AdminRights. Which of the
    ''' two applied decides the flags handed to ResetAdPassword.
    ''' </summary>
    <WebMethod()> _
    Public Function SetADpassword(accountName As String, ADpassword As String) As String
        ' Records whether the caller got through as an admin (True) or as the account holder
        ' (False). It is set before the Try and passed twice to ResetAdPassword.
        Dim FenrirexAdmin As Boolean
        ' Called when:
        '   Admin performs manual update by entering a specific password 
        '       - local admins through the admin tool
        '       - public key vault generated password is fetched from server and then set by admin tool. 
        '       -- initiated via an admin action directed at a selected MFA user account
        '   Using Server Password Vault
        '       - local agent detects account password join 
        InitialiseLog()

        _log.AddHeader1("SetADpassword")

        _log.AddText("Received Values           accountName: " & accountName, True)
        _log.AddText("                           ADpassword: " & Logfile.FormatPassword(ADpassword, ""), True)

        If Not VerifyNetworkConnection() Then
            Return Nothing
        End If

        ' Validation happens before the identity is examined, outside the Try, so empty arguments
        ' surface as raw ArgumentNullExceptions.
        If String.IsNullOrEmpty(accountName) Then Throw New ArgumentNullException("accountName", "Value cannot be empty")
        If String.IsNullOrEmpty(ADpassword) Then Throw New ArgumentNullException("ADpassword", "Value cannot be empty")

        _log.AddText(String.Format("Identity.Name: {0}", System.Web.HttpContext.Current.User.Identity.Name), True)
        _log.AddText(String.Format("Identity.IsAuthenticated: {0}", System.Web.HttpContext.Current.User.Identity.IsAuthenticated), True)

        ' Unlike most methods here, the unauthenticated case is handled by an Else branch rather
        ' than by falling through to the end.
        If System.Web.HttpContext.Current.User.Identity.IsAuthenticated Then
            ' Owner rights are checked first. A caller who is both the account holder and an admin
            ' is therefore treated as non-admin, and FenrirexAdmin is False.
            If CurrentUserRights(accountName) Then
                FenrirexAdmin = False
            ElseIf AdminRights(False) Then
                FenrirexAdmin = True
            Else
                ' Neither right held: 403 and Nothing, before any user lookup.
                ReturnHTTPStatusCode403("SetADpassword")
                Return Nothing
            End If

            _log.AddText("Authentication OK", True)

            Try
                _log.AddText("Creating user", True)
                ' The user is fetched with GetCoreUserBasic and must exist in AD. A missing
                ' account raises an ApplicationException that ends as a SOAP fault.
                Dim user As Fenrirex.Core.User = GetCoreUserBasic(accountName)

                If Not user.ExistsAD Then
                    Throw New System.ApplicationException("Unable to set the AD password as the specified user account does not exist in AD.")
                End If

                _log.AddText(String.Format("Calling ResetAdPassword({0}, True)", Logfile.FormatPassword(ADpassword, "")), True)
                ' FenrirexAdmin fills both flag arguments: True, True for an admin caller and
                ' False, False for the account holder.
                user.ResetAdPassword(ADpassword, FenrirexAdmin, FenrirexAdmin)

                _log.AddText(String.Format("The identity {0} updated the Active Directory password for the account {1}.", GetCurrentIdentityName(), accountName), True)
                ' Success event id 1656; the failure path uses 3656.
                EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} updated the Active Directory password for the account {1}.", GetCurrentIdentityName(), accountName), EventLogEntryType.Information, 1656)
                _log.AddLineBlank()
                Return String.Format("Password for Active Directory account {0} set successfully.", accountName)
            Catch ex As System.Exception
                _log.AddText(String.Format("An error occurred while the identity {0} attempted to update the Active Directory password on the account {1}.{2}Error: {3}", GetCurrentIdentityName(), accountName, vbCrLf, ex), True)
                ' The event log gets ex.Message, while the file log line above keeps the full
                ' exception text.
                EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred while the identity {0} attempted to update the Active Directory password on the account {1}.{2}Error: {3}", GetCurrentIdentityName(), accountName, vbCrLf, ex.Message), EventLogEntryType.Error, 3656)
                Throw New SoapException(String.Format("An error occurred calling SetADpassword. {0}", ex.Message), SoapException.ClientFaultCode)
            End Try
        Else
            ' Unauthenticated callers get 401 and Nothing without any user lookup.
            ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
            Return Nothing
        End If
    End Function


End Class
