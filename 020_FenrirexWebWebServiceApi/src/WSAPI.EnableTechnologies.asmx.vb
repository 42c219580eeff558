' Exposes SOAP operations that switch an account's PIN methods on or off, issue a new user seed,
' and set or clear emergency override. Every operation runs the same pipeline: start the log,
' record the inputs, check the network connection, check that the caller is authenticated and has
' the needed role, check the account name, load the user, call one method on it, save, then write
' a log line and a Windows event entry. Rejections before the Try return Nothing. Any failure
' inside the Try is logged and then rethrown as a SoapException with the client fault code.
Imports System
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Fenrirex.Core


Partial Public Class WSAPI
   Inherits System.Web.Services.WebService


   ''' <summary>
   ''' Enables the PIN grid method for one account and returns a confirmation string. Its
   ''' informational event id is 1684 and its error id is 3684; each later operation raises both ids
   ''' by one.
   ''' </summary>
   <WebMethod()> _
   Public Function EnablePinGrid(accountName As String) As String

      ' This call must come first, because every later step writes through _log, including the
      ' early returns for network and authorization failures.
      InitialiseLog()
      _log.AddHeader1("EnablePinGrid")
      ' Eleven spaces follow "Received Values" (15 characters), so the colon after "accountName"
      ' lands at column 37. That matches the indented parameter lines in EnableEmergencyOverride,
      ' for example 8 spaces plus "emergencyOverrideExpiryMethod" (29 characters).
      _log.AddText("Received Values" & Space(11) & "accountName: " & accountName, True)

      ' The network check runs before any identity or role check. If it fails, the method returns
      ' Nothing and nothing about the caller or the account is logged or touched.
      If Not VerifyNetworkConnection() Then
         Return Nothing
      End If
      ' Name and IsAuthenticated are logged before the checks, so rejected calls still show who
      ' tried.
      _log.AddText(String.Format("Identity.Name: {0}", HttpContext.Current.User.Identity.Name), True)
      _log.AddText(String.Format("Identity.IsAuthenticated: {0}", HttpContext.Current.User.Identity.IsAuthenticated), True)


      'Check authentication and rights
      If HttpContext.Current.User.Identity.IsAuthenticated Then
         ' A caller who is authenticated but lacks the admin-or-operator role gets the 403 path
         ' and Nothing is returned. These returns sit outside the Try, so no error event is
         ' written and no SoapException is raised.
         If AdminOrOperatorRights(False) = False Then
            ReturnHTTPStatusCode403("EnablePinGrid")
            Return Nothing
         End If
      Else
         ' An unauthenticated request is answered with 401 instead of a SOAP fault.
         ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
         Return Nothing
      End If

      'If authenticated and authorized, enable the user account for PINgrid
      _log.AddText("Authentication OK", True)

      ' Only the steps after authorization run inside the Try, so every failure from here on (bad
      ' input, a missing user, a failed save) goes through the single catch below.
      Try
         ' In Visual Basic, comparing a String with = Nothing is also True for "", so both a null
         ' and an empty account name throw here. The exception is caught below and reaches the
         ' client as "An error occurred calling EnablePinGrid. " followed by the exception
         ' message.
         If accountName = Nothing Then
            Throw New ArgumentNullException("accountName", "Value cannot be empty")
         End If


         'Get the user
         _log.AddText("Getting user", True)
         Dim cu As Fenrirex.Core.User
         ' The basic lookup is held in a plain variable rather than a Using block, unlike the
         ' protected lookups used by the seed and emergency override operations.
         cu = GetCoreUserBasic(accountName)


         'Enable PINgrid
         _log.AddText("Calling EnablePinGrid", True)
         ' The change is made on the user object first, and Save follows as a separate step. A
         ' failure in either step skips the success logging and goes to the catch.
         cu.EnablePinGrid(True)

         'Save the changes
         _log.AddText("Calling Save", True)
         ' Save(False) is the only write in this method. The success log, the event entry and the
         ' return value are produced only after it returns.
         cu.Save(False)

         'Log as info
         _log.AddText(String.Format("The identity {0} enabled the user account {1} for PINgrid.", _
                                    GetCurrentIdentityName(), _
                                    accountName), True)
         ' The event entry repeats the log text but goes to the service's event source with type
         ' Information. Event id 1684 pairs with error id 3684 in the catch.
         EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, _
                             String.Format("The identity {0} enabled the user account {1} for PINgrid.", _
                                           GetCurrentIdentityName(), _
                                           accountName), _
                             EventLogEntryType.Information, 1684)
         ' A blank line separates this request from the next one in the text log.
         _log.AddLineBlank()

         'Return 
         Return String.Format("User account {0} successfully enabled for PINgrid.", _
                              accountName)
      Catch ex As Exception
         ' The text log receives the whole exception (formatting ex gives type, message and stack
         ' trace), while the event entry below receives only ex.Message.
         _log.AddText(String.Format("An error occurred while the identity {0} attempted to enable the user account {1} for PINgrid:{2}Error: {3}", _
                                    GetCurrentIdentityName(), _
                                    accountName, _
                                    vbCrLf, _
                                    ex), True)
         EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, _
                             String.Format("An error occurred while the identity {0} attempted to enable the user account {1} for PINgrid:{2}Error: {3}", _
                                           GetCurrentIdentityName(), _
                                           accountName, _
                                           vbCrLf, _
                                           ex.Message), _
                             EventLogEntryType.Error, 3684)
         ' Every caught failure, including ones raised by the user object or by Save, is reported
         ' to the SOAP caller as a client fault. Only the message text is carried; the original
         ' exception is not attached.
         Throw New SoapException(String.Format("An error occurred calling EnablePinGrid. {0}", ex.Message), SoapException.ClientFaultCode)
      End Try
   End Function


   ''' <summary>
   ''' Same pipeline as EnablePinGrid, but it calls EnablePinPhrase on the user and uses event ids
   ''' 1685 and 3685.
   ''' </summary>
   <WebMethod()> _
   Public Function EnablePinPhrase(accountName As String) As String

      InitialiseLog()
      _log.AddHeader1("EnablePinPhrase")
      _log.AddText("Received Values" & Space(11) & "accountName: " & accountName, True)

      ' A failed network check returns Nothing before the caller's identity is logged.
      If Not VerifyNetworkConnection() Then
         Return Nothing
      End If
      _log.AddText(String.Format("Identity.Name: {0}", HttpContext.Current.User.Identity.Name), True)
      _log.AddText(String.Format("Identity.IsAuthenticated: {0}", HttpContext.Current.User.Identity.IsAuthenticated), True)


      'Check authentication and rights
      If HttpContext.Current.User.Identity.IsAuthenticated Then
         ' The role check here is admin-or-operator, the same as the grid operations.
         If AdminOrOperatorRights(False) = False Then
            ReturnHTTPStatusCode403("EnablePinPhrase")
            Return Nothing
         End If
      Else
         ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
         Return Nothing
      End If

      'If authenticated and authorized, enable the user account for PINphrase
      _log.AddText("Authentication OK", True)

      Try
         ' The empty-or-null check from EnablePinGrid applies here as well, since = Nothing
         ' matches "".
         If accountName = Nothing Then
            Throw New ArgumentNullException("accountName", "Value cannot be empty")
         End If


         'Get the user
         _log.AddText("Getting user", True)
         Dim cu As Fenrirex.Core.User
         ' The user is loaded with the basic lookup and not disposed, as in the other enable and
         ' disable methods.
         cu = GetCoreUserBasic(accountName)


         'Enable PINphrase
         _log.AddText("Calling EnablePinPhrase", True)
         ' True is passed as in every enable and disable call in this file. Save follows so the
         ' new state is stored.
         cu.EnablePinPhrase(True)

         'Save the changes
         _log.AddText("Calling Save", True)
         cu.Save(False)

         'Log as info
         _log.AddText(String.Format("The identity {0} enabled the user account {1} for PINphrase.", _
                                    GetCurrentIdentityName(), _
                                    accountName), True)
         ' Id 1685 marks success here; 3685 is used in the catch below.
         EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, _
                             String.Format("The identity {0} enabled the user account {1} for PINphrase.", _
                                           GetCurrentIdentityName(), _
                                           accountName), _
                             EventLogEntryType.Information, 1685)
         _log.AddLineBlank()

         'Return 
         Return String.Format("User account {0} successfully enabled for PINphrase.", _
                              accountName)
      Catch ex As Exception
         ' Full exception text for the file log; only the message goes to the event entry that
         ' follows.
         _log.AddText(String.Format("An error occurred while the identity {0} attempted to enable the user account {1} for PINphrase:{2}Error: {3}", _
                                    GetCurrentIdentityName(), _
                                    accountName, _
                                    vbCrLf, _
                                    ex), True)
         EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, _
                             String.Format("An error occurred while the identity {0} attempted to enable the user account {1} for PINphrase:{2}Error: {3}", _
                                           GetCurrentIdentityName(), _
                                           accountName, _
                                           vbCrLf, _
                                           ex.Message), _
                             EventLogEntryType.Error, 3685)
         ' The SOAP fault message starts with this operation's name, so a caller can tell which
         ' call failed.
         Throw New SoapException(String.Format("An error occurred calling EnablePinPhrase. {0}", ex.Message), SoapException.ClientFaultCode)
      End Try
   End Function


   ''' <summary>
   ''' Enables the PIN pass method, with event ids 1686 and 3686. The messages are built with &amp;
   ''' instead of String.Format, but the wording matches the other methods.
   ''' </summary>
   <WebMethod()> _
   Public Function EnablePinPass(accountName As String) As String

      InitialiseLog()
      _log.AddHeader1("EnablePinPass")
      _log.AddText("Received Values" & Space(11) & "accountName: " & accountName, True)

      ' The method returns Nothing before authorization if the connection check fails.
      If Not VerifyNetworkConnection() Then
         Return Nothing
      End If
      _log.AddText(String.Format("Identity.Name: {0}", HttpContext.Current.User.Identity.Name), True)
      _log.AddText(String.Format("Identity.IsAuthenticated: {0}", HttpContext.Current.User.Identity.IsAuthenticated), True)


      'Check authentication and rights
      If HttpContext.Current.User.Identity.IsAuthenticated Then
         ' Operators as well as admins may call this.
         If AdminOrOperatorRights(False) = False Then
            ReturnHTTPStatusCode403("EnablePinPass")
            Return Nothing
         End If
      Else
         ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
         Return Nothing
      End If

      'If authenticated and authorized, enable the user account for PINpass
      _log.AddText("Authentication OK", True)

      Try
         ' A null or empty name throws and ends as a SOAP client fault.
         If accountName = Nothing Then
            Throw New ArgumentNullException("accountName", "Value cannot be empty")
         End If


         'Get the user
         _log.AddText("Getting user", True)
         Dim cu As Fenrirex.Core.User
         cu = GetCoreUserBasic(accountName)


         'Enable PINpass
         _log.AddText("Calling EnablePinPass", True)
         ' The pass method is enabled on the loaded user before the save.
         cu.EnablePinPass(True)

         'Save the changes
         _log.AddText("Calling Save", True)
         cu.Save(False)

         'Log as info
         _log.AddText(String.Format("The identity {0} enabled the user account {1} for PINpass.", _
                                    GetCurrentIdentityName(), _
                                    accountName), True)
         ' Informational event id 1686.
         EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, _
                             "The identity " & GetCurrentIdentityName() & " enabled the user account " & accountName & " for PINpass.", _
                             EventLogEntryType.Information, 1686)
         _log.AddLineBlank()

         'Return 
         Return String.Format("User account {0} successfully enabled for PINpass.", _
                              accountName)
      Catch ex As Exception
         ' The log text embeds ex through String.Format, so the stack trace is kept; the event
         ' entry below uses only ex.Message.
         _log.AddText("An error occurred while the identity " & GetCurrentIdentityName() & " attempted to enable the user account " & accountName & " for PINpass:" & vbCrLf & _
                      String.Format("Error: {0}", ex), True)
         EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, _
                             "An error occurred while the identity " & GetCurrentIdentityName() & " attempted to enable the user account " & accountName & " for PINpass:" & vbCrLf & _
                             "Error: " & ex.Message, _
                             EventLogEntryType.Error, 3686)
         ' The fault message joins the operation name and the original message with &.
         Throw New SoapException("An error occurred calling EnablePinPass. " & ex.Message, SoapException.ClientFaultCode)
      End Try
   End Function


   ''' <summary>
   ''' Turns the PIN grid method off for one account, with event ids 1687 and 3687. The flow and
   ''' role check are the same as the enable methods.
   ''' </summary>
   <WebMethod()> _
   Public Function DisablePinGrid(accountName As String) As String

      InitialiseLog()
      _log.AddHeader1("DisablePinGrid")
      _log.AddText("Received Values" & Space(11) & "accountName: " & accountName, True)

      ' Network check first; on failure the method returns Nothing.
      If Not VerifyNetworkConnection() Then
         Return Nothing
      End If
      _log.AddText(String.Format("Identity.Name: {0}", HttpContext.Current.User.Identity.Name), True)
      _log.AddText(String.Format("Identity.IsAuthenticated: {0}", HttpContext.Current.User.Identity.IsAuthenticated), True)


      'Check authentication and rights
      If HttpContext.Current.User.Identity.IsAuthenticated Then
         ' Disabling needs the same admin-or-operator role as enabling.
         If AdminOrOperatorRights(False) = False Then
            ReturnHTTPStatusCode403("DisablePinGrid")
            Return Nothing
         End If
      Else
         ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
         Return Nothing
      End If

      'If authenticated and authorized, disable the user account for PINgrid
      _log.AddText("Authentication OK", True)

      Try
         ' A null or empty name raises ArgumentNullException, which the catch turns into a SOAP
         ' fault.
         If accountName = Nothing Then
            Throw New ArgumentNullException("accountName", "Value cannot be empty")
         End If


         'Get the user
         _log.AddText("Getting user", True)
         Dim cu As Fenrirex.Core.User
         cu = GetCoreUserBasic(accountName)


         'Disable PINgrid
         _log.AddText("Calling DisablePinGrid", True)
         ' The disable call also takes True, the same argument the enable calls pass.
         cu.DisablePinGrid(True)

         'Save the changes
         _log.AddText("Calling Save", True)
         cu.Save(False)

         'Log as info
         _log.AddText(String.Format("The identity {0} disabled the user account {1} for PINgrid.", _
                                    GetCurrentIdentityName(), _
                                    accountName), True)
         ' Success is recorded under event id 1687.
         EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, _
                             "The identity " & GetCurrentIdentityName() & " disabled the user account " & accountName & " for PINgrid.", _
                             EventLogEntryType.Information, 1687)
         _log.AddLineBlank()

         'Return 
         Return String.Format("User account {0} successfully disabled for PINgrid.", _
                              accountName)
      Catch ex As Exception
         ' Full exception in the file log, message only in the event entry.
         _log.AddText("An error occurred while the identity " & GetCurrentIdentityName() & " attempted to disable the user account " & accountName & " for PINgrid:" & vbCrLf & _
                                    String.Format("Error: {0}", ex), True)
         EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, _
                             "An error occurred while the identity " & GetCurrentIdentityName() & " attempted to disable the user account " & accountName & " for PINgrid:" & vbCrLf & _
                             "Error: " & ex.Message, _
                             EventLogEntryType.Error, 3687)
         ' The error is rethrown as a client fault naming DisablePinGrid.
         Throw New SoapException("An error occurred calling DisablePinGrid. " & ex.Message, SoapException.ClientFaultCode)
      End Try
   End Function


   ''' <summary>
   ''' Turns the PIN phrase method off, with event ids 1688 and 3688.
   ''' </summary>
   <WebMethod()> _
   Public Function DisablePinPhrase(accountName As String) As String

      InitialiseLog()
      _log.AddHeader1("DisablePinPhrase")
      _log.AddText("Received Values" & Space(11) & "accountName: " & accountName, True)

      ' The method returns Nothing, without any account work, when the network check fails.
      If Not VerifyNetworkConnection() Then
         Return Nothing
      End If
      _log.AddText(String.Format("Identity.Name: {0}", HttpContext.Current.User.Identity.Name), True)
      _log.AddText(String.Format("Identity.IsAuthenticated: {0}", HttpContext.Current.User.Identity.IsAuthenticated), True)


      'Check authentication and rights
      If HttpContext.Current.User.Identity.IsAuthenticated Then
         ' The caller must hold the admin or operator role.
         If AdminOrOperatorRights(False) = False Then
            ReturnHTTPStatusCode403("DisablePinPhrase")
            Return Nothing
         End If
      Else
         ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
         Return Nothing
      End If

      'If authenticated and authorized, disable the user account for PINphrase
      _log.AddText("Authentication OK", True)

      Try
         ' Empty and null names are both rejected here.
         If accountName = Nothing Then
            Throw New ArgumentNullException("accountName", "Value cannot be empty")
         End If


         'Get the user
         _log.AddText("Getting user", True)
         Dim cu As Fenrirex.Core.User
         cu = GetCoreUserBasic(accountName)


         'Disable PINphrase
         _log.AddText("Calling DisablePinPhrase", True)
         ' The phrase method is disabled on the loaded user object; Save then stores the change.
         cu.DisablePinPhrase(True)

         'Save the changes
         _log.AddText("Calling Save", True)
         cu.Save(False)

         'Log as info
         _log.AddText(String.Format("The identity {0} disabled the user account {1} for PINphrase.", _
                                    GetCurrentIdentityName(), _
                                    accountName), True)
         ' Event id 1688 on success.
         EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, _
                             "The identity " & GetCurrentIdentityName() & " disabled the user account " & accountName & " for PINphrase.", _
                             EventLogEntryType.Information, 1688)
         _log.AddLineBlank()

         'Return 
         Return String.Format("User account {0} successfully disabled for PINphrase.", _
                              accountName)
      Catch ex As Exception
         ' The log gets the full exception and the event entry gets the message only.
         _log.AddText("An error occurred while the identity " & GetCurrentIdentityName() & " attempted to disable the user account " & accountName & " for PINphrase:" & vbCrLf & _
                      String.Format("Error: {0}", ex), True)
         EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, _
                             "An error occurred while the identity " & GetCurrentIdentityName() & " attempted to disable the user account " & accountName & " for PINphrase:" & vbCrLf & _
                             "Error: " & ex.Message, _
                             EventLogEntryType.Error, 3688)
         ' Failures reach the caller as a client fault.
         Throw New SoapException("An error occurred calling DisablePinPhrase. " & ex.Message, SoapException.ClientFaultCode)
      End Try
   End Function


   ''' <summary>
   ''' Turns the PIN pass method off, with event ids 1689 and 3689.
   ''' </summary>
   <WebMethod()> _
   Public Function DisablePinPass(accountName As String) As String

      InitialiseLog()
      _log.AddHeader1("DisablePinPass")
      _log.AddText("Received Values" & Space(11) & "accountName: " & accountName, True)

      ' The network check runs before any identity logging.
      If Not VerifyNetworkConnection() Then
         Return Nothing
      End If
      _log.AddText(String.Format("Identity.Name: {0}", HttpContext.Current.User.Identity.Name), True)
      _log.AddText(String.Format("Identity.IsAuthenticated: {0}", HttpContext.Current.User.Identity.IsAuthenticated), True)


      'Check authentication and rights
      If HttpContext.Current.User.Identity.IsAuthenticated Then
         ' Admin or operator rights are required.
         If AdminOrOperatorRights(False) = False Then
            ReturnHTTPStatusCode403("DisablePinPass")
            Return Nothing
         End If
      Else
         ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
         Return Nothing
      End If

      'If authenticated and authorized, disable the user account for PINpass
      Try
         ' In this method the name check runs before "Authentication OK" is logged, so a request
         ' with an empty name never writes that line, unlike the other operations.
         If accountName = Nothing Then
            Throw New ArgumentNullException("accountName", "Value cannot be empty")
         End If

         _log.AddText("Authentication OK", True)


         'Get the user
         _log.AddText("Getting user", True)
         Dim cu As Fenrirex.Core.User
         ' Basic lookup with no Using block.
         cu = GetCoreUserBasic(accountName)

         'Disable PINpass
         _log.AddText("Calling DisablePinPass", True)
         ' The pass method is disabled, then Save persists it.
         cu.DisablePinPass(True)

         'Save the changes
         _log.AddText("Calling Save", True)
         cu.Save(False)

         'Log as info
         _log.AddText(String.Format("The identity {0} disabled the user account {1} for PINpass.", _
                                    GetCurrentIdentityName(), _
                                    accountName), True)
         ' Event id 1689 on success.
         EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, _
                             "The identity " & GetCurrentIdentityName() & " disabled the user account " & accountName & " for PINpass.", _
                             EventLogEntryType.Information, 1689)
         _log.AddLineBlank()

         'Return 
         Return String.Format("User account {0} successfully disabled for PINpass.", _
                              accountName)
      Catch ex As Exception
         ' The file log keeps the full exception and the event entry keeps only its message.
         _log.AddText("An error occurred while the identity " & GetCurrentIdentityName() & " attempted to disable the user account " & accountName & " for PINpass:" & vbCrLf & _
                      String.Format("Error: {0}", ex), True)
         EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, _
                             "An error occurred while the identity " & GetCurrentIdentityName() & " attempted to disable the user account " & accountName & " for PINpass:" & vbCrLf & _
                             "Error: " & ex.Message, _
                             EventLogEntryType.Error, 3689)
         ' Rethrown as a client fault naming DisablePinPass.
         Throw New SoapException("An error occurred calling DisablePinPass. " & ex.Message, SoapException.ClientFaultCode)
      End Try
   End Function


   ''' <summary>
   ''' Issues a new user seed for an existing account, with event ids 1690 and 3690. Unlike the rest
   ''' of this file, it accepts only admin rights, and it checks that the account exists before
   ''' changing anything.
   ''' </summary>
   <WebMethod()> _
   Public Function GenerateNewUserSeed(accountName As String) As String

      InitialiseLog()
      _log.AddHeader1("GenerateNewUserSeed")
      _log.AddText("Received Values" & Space(11) & "accountName: " & accountName, True)

      ' A failed connection check returns Nothing before authorization.
      If Not VerifyNetworkConnection() Then
         Return Nothing
      End If
      _log.AddText(String.Format("Identity.Name: {0}", HttpContext.Current.User.Identity.Name), True)
      _log.AddText(String.Format("Identity.IsAuthenticated: {0}", HttpContext.Current.User.Identity.IsAuthenticated), True)


      'Check authentication and rights
      If HttpContext.Current.User.Identity.IsAuthenticated Then
         ' AdminRights is used instead of AdminOrOperatorRights, so an operator-only caller gets
         ' 403 here.
         If AdminRights(False) = False Then
            ReturnHTTPStatusCode403("GenerateNewUserSeed")
            Return Nothing
         End If
      Else
         ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
         Return Nothing
      End If

      _log.AddText("Authentication OK", True)


      Try
         ' A null or empty name throws before any lookup is made.
         If accountName = Nothing Then
            Throw New ArgumentNullException("accountName", "Value cannot be empty")
         End If

         'Get the user
         _log.AddText("Getting user", True)
         ' The protected lookup is wrapped in Using, so the user object is disposed when the block
         ' ends, whether the seed is written or an exception leaves the block.
         Using cu As Fenrirex.Core.User = GetCoreUserProtected(accountName)
            _log.AddText(String.Format("User Exists: {0}", cu.Exists), True)
            ' Exists is tested first, so a name that finds no account never reaches
            ' GenerateUserSeed or Save.
            If cu.Exists Then
               _log.AddText("Calling GenerateUserSeed", True)
               cu.GenerateUserSeed(True)
               _log.AddText("Calling Save", True)
               cu.Save(False)
            Else
               _log.AddText("Throwing ApplicationException", True)
               ' This exception is thrown inside the Try, so the method's own catch logs it under
               ' event id 3690 and turns it into a SOAP client fault with this message.
               Throw New ApplicationException("Unable to generate new user seed as the specified user account does not exist.")
            End If

         End Using

         ' The success log and event entry run after the Using block has ended, so they use only
         ' accountName and the caller's identity, not the user object.
         _log.AddText(String.Format("The identity {0} generated a new User Seed for the user account {1}.", _
                                    GetCurrentIdentityName(), _
                                    accountName), True)
         ' Event id 1690 marks a generated seed.
         EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, _
                             String.Format("The identity {0} generated a new User Seed for the user account {1}.", _
                                           GetCurrentIdentityName(), _
                                           accountName), _
                             EventLogEntryType.Information, 1690)
         _log.AddLineBlank()

         'Return
         Return String.Format("A new seed for user account {0} generated successfully.", _
                              accountName)

      Catch ex As Exception
         ' The file log keeps the full exception and the event entry keeps only its message.
         _log.AddText(String.Format("An error occurred while the identity {0} attempted to generate a new User Seed for the user account {1}.{2}Error: {3}", _
                                    GetCurrentIdentityName(), _
                                    accountName, _
                                    vbCrLf, _
                                    ex), True)
         EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, _
                             String.Format("An error occurred while the identity {0} attempted to generate a new User Seed for the user account {1}.{2}Error: {3}", _
                                           GetCurrentIdentityName(), _
                                           accountName, _
                                           vbCrLf, _
                                           ex.Message), _
                             EventLogEntryType.Error, 3690)
         ' Every failure, including the missing-account case, surfaces as a client fault.
         Throw New SoapException(String.Format("An error occurred calling GenerateNewUserSeed. {0}", ex.Message), SoapException.ClientFaultCode)
      End Try
   End Function


   ''' <summary>
   ''' Turns on emergency override for an account, using the given expiry method, AD-password flag
   ''' and override code. Event ids are 1691 and 3691. The raw code goes only to the user object;
   ''' every log and event line shows the masked form.
   ''' </summary>
   <WebMethod()> _
   Public Function EnableEmergencyOverride(accountName As String, _
                                           emergencyOverrideExpiryMethod As EmergencyOverrideExpiryMethods, _
                                           useADpassword As Boolean, _
                                           emergencyOverrideCode As String) As String

      InitialiseLog()

      ' The code is masked before anything is logged, so the plain value is never written to the
      ' text log or the event log, even on the error path.
      Dim maskedEmergencyOverrideCode As String = Logfile.FormatPassword(emergencyOverrideCode, "")

      _log.AddHeader1("EnableEmergencyOverride")
      _log.AddText("Received Values" & Space(11) & "accountName: " & accountName, True)
      ' The labels are padded so each colon lines up at column 37 with "accountName:" above. For
      ' example, 24 spaces plus "useADpassword" (13 characters) makes 37.
      _log.AddText("        emergencyOverrideExpiryMethod: " & emergencyOverrideExpiryMethod, True)
      _log.AddText("                        useADpassword: " & useADpassword, True)
      _log.AddText("                emergencyOverrideCode: " & maskedEmergencyOverrideCode, True)

      ' A failed connection check returns Nothing, after the masked inputs are already logged.
      If Not VerifyNetworkConnection() Then
         Return Nothing
      End If
      _log.AddText(String.Format("Identity.Name: {0}", HttpContext.Current.User.Identity.Name), True)
      _log.AddText(String.Format("Identity.IsAuthenticated: {0}", HttpContext.Current.User.Identity.IsAuthenticated), True)


      'Check authentication and rights
      If HttpContext.Current.User.Identity.IsAuthenticated Then
         ' Admin or operator rights are required.
         If AdminOrOperatorRights(False) = False Then
            ReturnHTTPStatusCode403("EnableEmergencyOverride")
            Return Nothing
         End If
      Else
         ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
         Return Nothing
      End If

      'If authenticated and authorized, Enable Emergency Override
      _log.AddText("Authentication OK", True)


      Try
         ' A null or empty name is rejected before the user is loaded.
         If accountName = Nothing Then
            Throw New ArgumentNullException("accountName", "Value cannot be empty")
         End If

         'Get the user
         _log.AddText("Getting user", True)
            ' The protected lookup is disposed at End Using, after Save returns or when an
            ' exception leaves the block.
            Using cu As Fenrirex.Core.User = GetCoreUserProtected(accountName)

            'Enable Emergency Override
            _log.AddText("Calling EnableEmergencyOverride", True)
            ' This is the only place where the unmasked emergencyOverrideCode is passed on.
            cu.EnableEmergencyOverride(emergencyOverrideExpiryMethod, useADpassword, emergencyOverrideCode)

            'Now save the changes
            _log.AddText("Calling Save", True)
            ' Save(False) stores the override settings.
            cu.Save(False)
         End Using
         ' The success record lists the expiry method by name through ToString, the flag, and the
         ' masked code.
         _log.AddText("The identity " & GetCurrentIdentityName() & " enabled Emergency Override for the user account " & accountName & " as follows:" & vbCrLf &
                      "Emergency Override Expiry Method: " & emergencyOverrideExpiryMethod.ToString & vbCrLf &
                      "Use AD password: " & useADpassword.ToString & vbCrLf &
                      "Emergency Override Code: " & maskedEmergencyOverrideCode, True)
         ' Event id 1691; the message repeats the settings, with the masked code.
         EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, _
                             "The identity " & GetCurrentIdentityName() & " enabled Emergency Override for the user account " & accountName & " as follows:" & vbCrLf &
                             "Emergency Override Expiry Method: " & emergencyOverrideExpiryMethod.ToString & vbCrLf &
                             "Use AD password: " & useADpassword.ToString & vbCrLf &
                             "Emergency Override Code: " & maskedEmergencyOverrideCode, _
                              EventLogEntryType.Information, 1691)
         _log.AddLineBlank()

         'Return
         Return String.Format("Emergency Override for user account {0} enabled successfully.", _
                              accountName)


      Catch ex As Exception
         ' The error record repeats the requested settings, with the code still masked, before the
         ' full exception.
         _log.AddText("An error occurred while the identity " & GetCurrentIdentityName() & " attempted to enable Emergency Override for the user account " & accountName & " as follows:" & vbCrLf &
                      "Emergency Override Expiry Method: " & emergencyOverrideExpiryMethod.ToString & vbCrLf &
                      "Use AD password: " & useADpassword.ToString & vbCrLf &
                      "Emergency Override Code: " & maskedEmergencyOverrideCode & vbCrLf &
                      String.Format("Error: {0}", ex), True)
         ' Error event id 3691 carries only ex.Message, after the settings.
         EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, _
                             "An error occurred while the identity " & GetCurrentIdentityName() & " attempted to enable Emergency Override for the user account " & accountName & " as follows:" & vbCrLf &
                             "Emergency Override Expiry Method: " & emergencyOverrideExpiryMethod.ToString & vbCrLf &
                             "Use AD password: " & useADpassword.ToString & vbCrLf &
                             "Emergency Override Code: " & maskedEmergencyOverrideCode & vbCrLf &
                             "Error: " & ex.Message, _
                             EventLogEntryType.Error, 3691)
         ' Rethrown to the caller as a client fault.
         Throw New SoapException(String.Format("An error occurred calling EnableEmergencyOverride. {0}", ex.Message), SoapException.ClientFaultCode)
      End Try
   End Function


   ''' <summary>
   ''' Clears emergency override for an account, with event ids 1692 and 3692. No settings are
   ''' needed beyond the account name.
   ''' </summary>
   <WebMethod()> _
   Public Function DisableEmergencyOverride(accountName As String) As String

      InitialiseLog()
      _log.AddHeader1("DisableEmergencyOverride")
      _log.AddText("Received Values" & Space(11) & "accountName: " & accountName, True)

      ' A failed network check returns Nothing.
      If Not VerifyNetworkConnection() Then
         Return Nothing
      End If
      _log.AddText(String.Format("Identity.Name: {0}", HttpContext.Current.User.Identity.Name), True)
      _log.AddText(String.Format("Identity.IsAuthenticated: {0}", HttpContext.Current.User.Identity.IsAuthenticated), True)


      'Check authentication and rights
      If HttpContext.Current.User.Identity.IsAuthenticated Then
         ' The same admin-or-operator role as enabling the override.
         If AdminOrOperatorRights(False) = False Then
            ReturnHTTPStatusCode403("DisableEmergencyOverride")
            Return Nothing
         End If
      Else
         ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
         Return Nothing
      End If


      'If authenticated and authorized, Disable Emergency Override
      _log.AddText("Authentication OK", True)

      Try
         ' Both null and "" fail this check and end as a SOAP fault.
         If accountName = Nothing Then
            Throw New ArgumentNullException("accountName", "Value cannot be empty")
         End If

         'Get the user
         _log.AddText("Getting user", True)
         ' The protected lookup is disposed at End Using, like the seed and enable operations.
         Using cu As Fenrirex.Core.User = GetCoreUserProtected(accountName)

            'Disable Emergency Override
            _log.AddText("Calling DisableEmergencyOverride", True)
            ' No arguments are passed; the call only clears the override state before the save.
            cu.DisableEmergencyOverride()

            'Now save the changes
            _log.AddText("Calling Save", True)
            cu.Save(False)
         End Using

         ' The log and event entries are written after the user object is disposed and refer only
         ' to names.
         _log.AddText("The identity " & GetCurrentIdentityName() & " disabled Emergency Override for the user account " & accountName & ".", True)
         EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, _
                             "The identity " & GetCurrentIdentityName() & " disabled Emergency Override for the user account " & accountName & ".", _
                              EventLogEntryType.Information, 1692)
         _log.AddLineBlank()

         'Return 
         Return String.Format("Emergency Override for user account {0} disabled successfully.", _
                                    accountName)

      Catch ex As Exception
         ' The file log keeps the full exception and the event entry keeps only its message.
         _log.AddText("An error occurred while the identity " & GetCurrentIdentityName() & " attempted to disable Emergency Override for the user account " & accountName & "." & vbCrLf & _
                      String.Format("Error: {0}", ex), True)
         EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, _
                             "An error occurred while the identity " & GetCurrentIdentityName() & " attempted to disable Emergency Override for the user account " & accountName & "." & vbCrLf & _
                             "Error: " & ex.Message, _
                              EventLogEntryType.Error, 3692)
         ' Failures reach the caller as a client fault naming DisableEmergencyOverride.
         Throw New SoapException(String.Format("An error occurred calling DisableEmergencyOverride. {0}", ex.Message), SoapException.ClientFaultCode)
      End Try
   End Function

End Class
