Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Fenrirex.Core
Imports Fenrirex.PasswordSecurity

Partial Public Class WSAPI

    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Creates and enables one user account from the four supplied strings and returns a
    ''' confirmation message; only an authenticated caller for whom AdminRights(False) is true gets
    ''' past the identity checks, and any later failure reaches the client as a SOAP client fault.
    ''' </summary>
    <WebMethod()>
    Public Function CreateUserEx(ByVal accountName As String, ByVal firstName As String, ByVal lastName As String, ByVal mailAddress As String) As String

        ' InitialiseLog is the first call in every web method here, before any use of _log, and
        ' each method then writes a header naming itself so its entries can be told apart.
        InitialiseLog()
        _log.AddHeader1("CreateUserEx")
        _log.AddText("Received Values           accountName: " & accountName, True)
        _log.AddText("                            firstName: " & firstName, True)
        _log.AddText("                             lastName: " & lastName, True)
        _log.AddText("                          mailAddress: " & mailAddress, True)

        ' When VerifyNetworkConnection returns False the method returns Nothing at once, before
        ' the identity checks and before any user object is touched.
        If Not VerifyNetworkConnection() Then
            Return Nothing
        End If

        _log.AddText($"Identity.Name: {HttpContext.Current.User.Identity.Name}", True)
        _log.AddText($"Identity.IsAuthenticated: {HttpContext.Current.User.Identity.IsAuthenticated}", True)
        ' An authenticated caller without admin rights gets a 403, and an unauthenticated caller
        ' gets a 401. Both paths return Nothing after the status is set, so the Try block below
        ' runs only for authorised callers.
        If HttpContext.Current.User.Identity.IsAuthenticated Then
            If Not AdminRights(False) Then
                ReturnHTTPStatusCode403("CreateUserEx")
                Return Nothing
            End If
        Else
            ReturnHTTPStatusCode(401, $"Anonymous connections are not permitted.")
            Return Nothing
        End If
        ' We are now authenticated AND authorised
        _log.AddText("Authentication OK", True)

        Try
            ' This check is inside the Try, so an empty account name is logged and written to the
            ' event log like any other failure, and it reaches the caller as a SOAP client fault
            ' rather than a raw ArgumentNullException.
            If String.IsNullOrEmpty(accountName) Then Throw New ArgumentNullException("accountName", "Value cannot be empty")

            _log.AddText("Creating user object", True)
            Dim _newUser As New Fenrirex.Core.User(accountName)
            _log.AddText("Creating user account", True)
            ' Null or empty optional fields are skipped instead of assigned, so the User object
            ' keeps whatever value its constructor gave that property.
            If Not String.IsNullOrEmpty(firstName) Then _newUser.FirstName = firstName
            If Not String.IsNullOrEmpty(lastName) Then _newUser.LastName = lastName
            If Not String.IsNullOrEmpty(mailAddress) Then _newUser.MailAddress = mailAddress
            ' The account is always created enabled and valid from the current server time. The
            ' end of validity is a fixed date, not one taken from the input.
            _newUser.Enabled = True
            _newUser.ValidFrom = DateTime.Now
            _newUser.ValidTo = New Date(9998, 12, 31)
            ' Create runs after all properties are set; if it throws, neither success message is
            ' written and the Catch reports the failure.
            _newUser.Create()
            _log.AddText($"The identity {GetCurrentIdentityName()} created the user account {accountName} as follows:{vbCrLf}" & $"First Name: {firstName}{vbCrLf}Last Name: {lastName}{vbCrLf}MailAddress: {mailAddress}", True)
            ' The same text goes to the file log and the Windows event log. The error path writes
            ' only ex.Message to the event log but the full exception to the file log.
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, $"The identity {GetCurrentIdentityName()} created the user account {accountName} as follows:{vbCrLf}" & $"First Name: {firstName}{vbCrLf}Last Name: {lastName}{vbCrLf}MailAddress: {mailAddress}", EventLogEntryType.Information, 1695)
            _log.AddText("Create user ex completed", True)
            _log.AddLineBlank()

            Return $"User account {accountName} was created successfully."

        Catch ex As Exception
            _log.AddText($"An error occurred while the identity {GetCurrentIdentityName()} attempted to create the user account {accountName}.{vbCrLf}" & $"First Name: {firstName}{vbCrLf}Last Name: {lastName}{vbCrLf}MailAddress: {mailAddress}" & $"Error: {ex}", True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, $"An error occurred while the identity {GetCurrentIdentityName()} attempted to create the user account {accountName}.{vbCrLf}" & $"First Name: {firstName}{vbCrLf}Last Name: {lastName}{vbCrLf}MailAddress: {mailAddress}" & $"Error: {ex.Message}", EventLogEntryType.Error, 3695)
            ' Every exception becomes a client fault with the original message appended, including
            ' errors raised inside Create.
            Throw New SoapException($"An error occurred calling CreateUserEx. {ex.Message}", SoapException.ClientFaultCode)

        End Try

    End Function

    ''' <summary>
    ''' Looks up one or more global settings by name and returns their values as a single
    ''' comma-separated line, in the order the names were given. No identity check is made here.
    ''' </summary>
    <WebMethod()>
    Public Function GetSettingsProperty(ByVal names As String) As String

        InitialiseLog()
        _log.AddHeader1("GetSettingsProperty")
        _log.AddText("Received Values                 names: " & names, True)

        If Not VerifyNetworkConnection() Then
            Return Nothing
        End If

        Try
            Dim propertyNames As String()
            Dim propertyValue As String
            Dim propertyValueFinal As String = String.Empty

            _log.AddText("Calling ParseCSV", True)
            ' If ParseCSV returns no names, propertyValueFinal stays empty and the later
            ' Substring(0, -1) throws; the Catch turns that into a client fault.
            propertyNames = ParseCSV(names)
            _log.AddText($"propertyNames length: {propertyNames.Length}", True)

            ' Work our way through the list of property names
            For Each name As String In propertyNames
                _log.AddText($"Calling GetSingleSettingsProperty({name.Trim()})", True)
                propertyValue = GetSingleSettingsProperty(name.Trim)
                _log.AddText($"value: {propertyValue}", True)

                ' Values that contain a space or comma are wrapped in double quotes so the reply
                ' stays parseable as CSV. For example, New York becomes "New York", while Oslo is
                ' appended as it is.
                If (Not String.IsNullOrEmpty(propertyValue)) AndAlso (propertyValue.Contains(" ") Or propertyValue.Contains(",")) Then
                    propertyValue = $"""{propertyValue}"""
                    _log.AddText($"edited value: {propertyValue}", True)
                End If
                ' Each value is followed by a comma, even the last one, and the trailing comma is
                ' cut off after the loop. For example, names "A,B" with values 1 and x y give
                ' "1,"x y",", which is trimmed to 1,"x y".
                propertyValueFinal = $"{propertyValueFinal}{propertyValue},"
                _log.AddText($"appended values: {propertyValueFinal}", True)
            Next

            ' Lose trailing comma
            propertyValueFinal = propertyValueFinal.Substring(0, propertyValueFinal.Length - 1)

            _log.AddText($"returning values: {propertyValueFinal}", True)
            _log.AddLineBlank()

            Return propertyValueFinal

        Catch ex As Exception
            _log.AddText($"An error occurred while getting property values from global settings.{vbCrLf}" &
                $"Names: {names}{vbCrLf}" &
                $"Error: {ex}", True)
            Throw New SoapException($"An error occurred calling GetSettingsProperty. {ex.Message}", SoapException.ClientFaultCode)
        End Try

    End Function

    ''' <summary>
    ''' Returns the whole global settings object serialised as XML, and logs the full XML text.
    ''' There is no identity check and no Try, so an error from GetCoreGlobalSettings is not caught
    ''' here.
    ''' </summary>
    <WebMethod>
    Public Function GetGlobalSettings() As String

        InitialiseLog()
        _log.AddHeader1("GetGlobalSettings")

        If Not VerifyNetworkConnection() Then
            Return Nothing
        End If

        ' Get the settings
        Dim settingsXML As String = GetCoreGlobalSettings().Xml
        _log.AddText($"settingsXML Length: {settingsXML.Length}", True)

        _log.AddText($"Returning: {settingsXML}", True)
        _log.AddLineBlank()

        Return settingsXML

    End Function

    ''' <summary>
    ''' Returns the account names found in one realm. The caller must be authenticated and must have
    ''' admin rights.
    ''' </summary>
    <WebMethod>
    Public Function GetFenrirexUsers(ByVal realm As String) As String()

        InitialiseLog()
        _log.AddHeader1("GetFenrirexUsers")

        If Not VerifyNetworkConnection() Then
            Return Nothing
        End If

        ' This check runs before the Try and before the identity checks, so an empty realm throws
        ' an ArgumentNullException that is not logged or wrapped into a client fault here.
        If String.IsNullOrEmpty(realm) Then Throw New ArgumentNullException("realm", "Value cannot be empty")

        _log.AddText($"Identity.Name: {HttpContext.Current.User.Identity.Name}", True)
        _log.AddText($"Identity.IsAuthenticated: {HttpContext.Current.User.Identity.IsAuthenticated}", True)
        If HttpContext.Current.User.Identity.IsAuthenticated Then
            If Not AdminRights(False) Then
                ReturnHTTPStatusCode403("GetFenrirexUsers")
                Return Nothing
            End If
        Else
            ReturnHTTPStatusCode(401, $"Anonymous connections are not permitted.")
            Return Nothing
        End If
        ' We are now authenticated AND authorised
        _log.AddText("Authentication OK", True)

        Try
            Dim userArray(,) As String
            Dim userCount As Integer

            Dim usersList As New List(Of String)

            _log.AddText("Calling GetUsers", True)
            ' RealmManager.GetUsers takes a list of realms, so the single realm is wrapped in a
            ' one-item list. The result is a two-dimensional array with one row for each user.
            userArray = RealmManager.GetUsers(New List(Of String) From {realm})
            ' GetLength(0) counts rows, not total cells. A 3 by 4 array gives a userCount of 3.
            userCount = CInt(userArray.GetLength(0))

            _log.AddText($"The identity {GetCurrentIdentityName()} queried the list of Fenrirex Users in the realm {realm}. Number found: {userCount}", True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, $"The identity {GetCurrentIdentityName()} queried the list of Fenrirex Users in the realm {realm}. Number found: {userCount}", EventLogEntryType.Information, 1646)

            ' Only column 0 of each row is returned. For rows like (alice, …), (bob, …) the reply
            ' is {alice, bob}, and any other columns are dropped.
            For i As Integer = 0 To userCount - 1
                usersList.Add(userArray(i, 0))
            Next

            _log.AddLineBlank()

            Return usersList.ToArray

        Catch ex As Exception
            _log.AddText($"An error occurred while the identity {GetCurrentIdentityName()} attempted to get the list of Fenrirex Users in the realm {realm}.{vbCrLf}Error: {ex}", True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, $"An error occurred while the identity {GetCurrentIdentityName()} attempted to get the list of Fenrirex Users in the realm {realm}.{vbCrLf}Error: {ex.Message}", EventLogEntryType.Error, 4126)
            Throw New SoapException($"An error occurred calling GetFenrirexUsers. {ex.Message}", SoapException.ClientFaultCode)

        End Try

    End Function

    ''' <summary>
    ''' Returns the user's XML in encrypted form as "cypherKey,cypherText". A random AES key
    ''' encrypts the compressed XML, and that key is encrypted with the public key in the caller's
    ''' base64 certificate. The method returns an empty string whenever any step yields nothing.
    ''' </summary>
    <WebMethod()>
    Public Function GetUser(ByVal accountName As String, ByVal base64Cert As String) As String

        InitialiseLog()
        _log.AddHeader1("GetUser")
        _log.AddText("Received Values           accountName: " & accountName, True)
        _log.AddText("                          base64Cert: " & base64Cert, True)

        If Not VerifyNetworkConnection() Then
            Return Nothing
        End If

        ' Both checks run outside any Try, so a missing argument throws straight out of the method
        ' without a SOAP fault being built here.
        If String.IsNullOrEmpty(accountName) Then Throw New ArgumentNullException("accountName", "Value cannot be empty")
        If String.IsNullOrEmpty(base64Cert) Then Throw New ArgumentNullException("base64Cert", "Value cannot be empty")

        Dim plainXML As String
        Dim cypherKey As String = String.Empty
        Dim cypherText As String = String.Empty
        Dim results As String = String.Empty

        ' Get user account
        _log.AddText("Getting user", True)
        ' The Using block disposes the user as soon as the XML is built. Everything after it works
        ' only on the plainXML string.
        Using _user As Fenrirex.Core.User = GetCoreUserProtected(accountName)
            ' Get XML, with the password expiry as GetUserProperty computes it
            _log.AddText("Calling ToXML", True)
            ' Item1 of the tuple from GetPasswordExpiryInfo is passed to ToXML, so the XML carries
            ' the same password expiry value that GetUserProperty computes.
            plainXML = _user.ToXML(New DynamicPasswordExpiry(_log).GetPasswordExpiryInfo(_user).Item1)
        End Using
        ' An empty XML string skips all encryption, and results stays empty.
        If String.IsNullOrEmpty(plainXML) Then
            _log.AddText("plainXML: Empty", True)
        Else
            _log.AddText($"plainXML Length: {plainXML.Length}", True)

            ' Get random 32 character AES key
            Dim aesKey As String = SymmetricCrypto.GetRandomString(32)

            ' Use supplied cert to encrypt AES key
            ' Encrypt key with the temporary certificate provided
            Using asymmetricCrypto As New AsymmetricCrypto
                ' The caller's certificate is loaded before the settings are read, so a malformed
                ' base64 certificate throws here, outside the inner Try, and leaves the method.
                asymmetricCrypto.FromBase64Cert(base64Cert)
                ' Encrypt the value
                _log.AddText("Getting settings", True)
                Dim settings As GlobalSettings = GetCoreGlobalSettings()
                Try
                    ' When no trusted root is configured, any supplied certificate is accepted.
                    ' When a root is configured, the key is encrypted only if the certificate
                    ' chains to that root. Otherwise cypherKey stays empty.
                    If String.IsNullOrEmpty(settings.FenrirexServerTrustedRootCertificate) Then
                        _log.AddText("OnlineVaultTrustedRootCertificate: Empty", True)
                        _log.AddText("Using certificate provided", True)
                        cypherKey = asymmetricCrypto.EncryptString(aesKey)
                    ElseIf asymmetricCrypto.IsCertificateInValidChain(settings.FenrirexServerTrustedRootCertificate) Then
                        _log.AddText("IsCertificateInValidChain: True", True)
                        _log.AddText("Using Trusted certificate provided", True)
                        cypherKey = asymmetricCrypto.EncryptString(aesKey)
                    Else
                        _log.AddText("IsCertificateInValidChain: False", True)
                    End If
                Catch ex As Exception
                    ' A failure while checking the chain or encrypting is only logged, not
                    ' rethrown. cypherKey then stays empty, and the method returns an empty string
                    ' instead of a fault.
                    _log.AddText($"Error: {ex}", True)
                End Try
            End Using

            ' cypherKey starts as String.Empty, so its Length can be read here even when neither
            ' encryption branch ran.
            _log.AddText($"cypherKey Length: {cypherKey.Length}", True)

            ' Check if we got the cypherKey
            If cypherKey.Length > 0 Then
                ' Encrypt the XML data using the AES key
                cypherText = SymmetricCrypto.EncryptCompressed(plainXML, aesKey)
                ' EncryptCompressed compresses and encrypts the XML with the same AES key that was
                ' just encrypted for the caller. The caller needs both parts to recover the XML.
                _log.AddText($"cypherText Length: {cypherText.Length}", True)
                ' Check we managed to encrypt it
                If cypherText.Length > 0 Then
                    ' The encrypted key comes first, followed by a comma and then the cipher text.
                    ' A caller recovers the two parts by splitting at the first comma.
                    results = $"{cypherKey},{cypherText}"
                End If
            End If
        End If

        ' Whatever the path, the log records the exact reply, which is either an empty string or
        ' the key and cipher text.
        _log.AddText($"Returning: {results}", True)
        _log.AddLineBlank()

        Return results

    End Function

    ''' <summary>
    ''' Reads one or more named properties from a single user account and returns them as a quoted,
    ''' comma-separated line, using the same quoting and trailing-comma trimming as
    ''' GetSettingsProperty.
    ''' </summary>
    <WebMethod()>
    Public Function GetUserProperty(ByVal accountName As String, ByVal names As String) As String

        InitialiseLog()
        _log.AddHeader1("GetUserProperty")
        _log.AddText("Received Values           accountName: " & accountName, True)
        _log.AddText("                                names: " & names, True)

        If Not VerifyNetworkConnection() Then
            Return Nothing
        End If

        Try
            ' ArgumentNullException derives from ArgumentException, so an empty account name is
            ' handled by the ArgumentException Catch below and becomes a client fault.
            If String.IsNullOrEmpty(accountName) Then Throw New ArgumentNullException("accountName", "Value cannot be empty")

            Dim propertyNames As String()
            Dim propertyValue As String
            Dim results As String = String.Empty

            _log.AddText("Calling ParseCSV(names)", True)
            propertyNames = ParseCSV(names)
            _log.AddText($"propertyNames length: {propertyNames.Length}", True)

            _log.AddText("Getting user", True)
            ' The user is loaded once and reused for every requested name, so all values come from
            ' one snapshot of the account.
            Using _user As Fenrirex.Core.User = GetCoreUserProtected(accountName)
                ' Work our way through the list of property names
                For Each name As String In propertyNames
                    _log.AddText($"Calling GetSingleUserProperty({accountName},{name.Trim()})", True)
                    propertyValue = GetSingleUserProperty(_user, name.Trim)
                    _log.AddText($"value: {propertyValue}", True)
                    ' A value with a space or comma is quoted. For example, for names
                    ' "FirstName,City" with values Ann and Den Haag, the reply is Ann,"Den Haag".
                    If (Not String.IsNullOrEmpty(propertyValue)) AndAlso (propertyValue.Contains(" ") Or propertyValue.Contains(",")) Then
                        propertyValue = $"""{propertyValue}"""
                        _log.AddText($"edited value: {propertyValue}", True)
                    End If
                    results = $"{results}{propertyValue},"
                    _log.AddText($"appended values: {results}", True)
                Next
            End Using

            ' Lose trailing comma
            results = results.Substring(0, results.Length - 1)

            _log.AddText($"returning result: {results}", True)
            _log.AddLineBlank()

            Return results

        Catch ex As ApplicationException
            ' The Catch clauses run in order from most specific to most general.
            ' ApplicationException and ArgumentException become client faults, and any other
            ' exception becomes a server fault. Putting the general Exception clause first would
            ' hide the other two.
            _log.AddText($"Application error in GetUserProperty: {ex}", True)
            Throw New SoapException($"A client error occurred calling GetUserProperty. {ex.Message}", SoapException.ClientFaultCode)

        Catch ex As ArgumentException
            _log.AddText($"Argument error in GetUserProperty: {ex}", True)
            Throw New SoapException($"An argument exception error occurred calling GetUserProperty. {ex.Message}", SoapException.ClientFaultCode)

        Catch ex As Exception
            _log.AddText($"Server error in GetUserProperty: {ex}", True)
            Throw New SoapException($"A server error occurred calling GetUserProperty. {ex.Message}", SoapException.ServerFaultCode)

        End Try

    End Function

    ''' <summary>
    ''' Sets several global settings in one call. names and values are parallel comma-separated
    ''' lists that are matched by position, and the changes are saved together once all of them are
    ''' applied. Only authenticated callers with admin rights get past the identity checks.
    ''' </summary>
    <WebMethod()>
    Public Function SetSettingsProperty(ByVal names As String, ByVal values As String) As String

        InitialiseLog()
        _log.AddHeader1("SetSettingsProperty")
        _log.AddText("Received Values                 names: " & names, True)
        _log.AddText("                               values: " & values, True)

        If Not VerifyNetworkConnection() Then
            Return Nothing
        End If

        _log.AddText($"Identity.Name: {HttpContext.Current.User.Identity.Name}", True)
        _log.AddText($"Identity.IsAuthenticated: {HttpContext.Current.User.Identity.IsAuthenticated}", True)
        If HttpContext.Current.User.Identity.IsAuthenticated Then
            If Not AdminRights(False) Then
                ReturnHTTPStatusCode403("SetSettingsProperty")
                Return Nothing
            End If
        Else
            ReturnHTTPStatusCode(401, $"Anonymous connections are not permitted.")
            Return Nothing
        End If
        ' We are now authenticated AND authorised
        _log.AddText("Authentication OK", True)

        Dim results As String = String.Empty

        Try
            Dim propertyNames As String()
            Dim propertyValues As String()

            _log.AddText("Calling ParseCSV(names)", True)
            propertyNames = ParseCSV(names)
            _log.AddText($"propertyNames length: {propertyNames.Length}", True)

            _log.AddText("Calling ParseCSV(values)", True)
            propertyValues = ParseCSV(values)
            _log.AddText($"propertyValues length: {propertyValues.Length}", True)

            ' Names and values are paired by index, so their counts must match. For example, "A,B"
            ' with "1" gives lengths 2 and 1 and throws before any setting is loaded or changed.
            If Not propertyNames.Length = propertyValues.Length Then
                _log.AddText($"An error occurred while setting property values on global settings. The number of entries for ""names"" ({propertyNames.Length}) and ""values"" ({propertyValues.Length}) must be the same.", True)
                Throw New ArgumentException($"An error occurred while setting property values on global settings. The number of entries for ""names"" ({propertyNames.Length}) and ""values"" ({propertyValues.Length}) must be the same.")
            End If

            _log.AddText("Getting Global Settings", True)
            ' All changes are applied to one settings object in memory and are saved only after
            ' the loop ends.
            Dim settings As GlobalSettings = GetCoreGlobalSettings()

            For i As Integer = 0 To propertyNames.Length - 1
                _log.AddText($"Calling SetSingleSettingsProperty({propertyNames(i).Trim()},{propertyValues(i).Trim()}, settings)", True)
                ' Each SetSingleSettingsProperty result is appended on its own line, so the reply
                ' has one line for each pair, in input order.
                results = $"{results}{SetSingleSettingsProperty(propertyNames(i).Trim, propertyValues(i).Trim, settings)}{vbCrLf}"
                _log.AddText($"result: {results}", True)
            Next

            _log.AddText("Calling Save", True)
            ' If any property assignment throws, execution jumps to the Catch before Save, so this
            ' call never reaches Save with a partly processed list.
            settings.Save()

            _log.AddText("Calling Reset", True)
            ' Reset is called only after Save has returned without throwing.
            Singleton.Instance().Reset(True)

            _log.AddText($"returning result: {results}", True)
            _log.AddLineBlank()

            Return results

        Catch ex As Exception
            _log.AddText($"An error occurred while setting property values on global settings.{vbCrLf}" &
                $"Names: {names}{vbCrLf}" &
                $"Values: {values}{vbCrLf}" &
                $"Error: {ex}", True)
            Throw New SoapException($"An error occurred calling SetSettingsProperty. {ex.Message}", SoapException.ClientFaultCode)
        End Try

    End Function

    ''' <summary>
    ''' Sets several properties on one user account from parallel comma-separated name and value
    ''' lists, then saves the account once. It returns one line of result text for each pair.
    ''' </summary>
    <WebMethod()>
    Public Function SetUserProperty(ByVal accountName As String, ByVal names As String, ByVal values As String) As String

        InitialiseLog()
        _log.AddHeader1("SetUserProperty")
        _log.AddText("Received Values           accountName: " & accountName, True)
        _log.AddText("                                names: " & names, True)
        _log.AddText("                               values: " & values, True)

        If Not VerifyNetworkConnection() Then
            Return Nothing
        End If

        Try
            ' The empty-name check is inside the Try, so it reaches the caller as a client fault
            ' that names SetUserProperty.
            If String.IsNullOrEmpty(accountName) Then Throw New ArgumentNullException("accountName", "Value cannot be empty")

            Dim propertyNames As String()
            Dim propertyValues As String()
            Dim results As String = String.Empty

            _log.AddText("Calling ParseCSV(names)", True)
            propertyNames = ParseCSV(names)
            _log.AddText($"propertyNames length: {propertyNames.Length}", True)

            _log.AddText("Calling ParseCSV(values)", True)
            propertyValues = ParseCSV(values)
            _log.AddText($"propertyValues length: {propertyValues.Length}", True)

            ' A count mismatch is detected before the user is loaded. For example, "Mail,Phone"
            ' with a single value is rejected without reading the account.
            If Not propertyNames.Length = propertyValues.Length Then
                _log.AddText($"An error occurred while setting property values on the user account {accountName}. The number of entries for ""names"" ({propertyNames.Length}) and ""values"" ({propertyValues.Length}) must be the same.", True)
                Throw New ArgumentException($"An error occurred while setting property values on the user account {accountName}. The number of entries for ""names"" ({propertyNames.Length}) and ""values"" ({propertyValues.Length}) must be the same.")
            End If

            _log.AddText("Getting user", True)
            Using _user As Fenrirex.Core.User = GetCoreUserProtected(accountName)
                For i As Integer = 0 To propertyNames.Length - 1
                    _log.AddText($"Calling SetSingleUserProperty({_user},{propertyNames(i).Trim()})", True)
                    ' Names and values are trimmed before use, so " Mail " with " a@b " is applied
                    ' as Mail with a@b.
                    results = $"{results}{SetSingleUserProperty(_user, propertyNames(i).Trim, propertyValues(i).Trim)}{vbCrLf}"
                    _log.AddText($"result: {results}", True)
                Next

                _log.AddText("Calling Save", True)
                ' Save runs once, after every property has been set and inside the Using block, so
                ' the user object is not yet disposed. An exception in the loop skips Save.
                _user.Save(False)
            End Using

            _log.AddText($"returning result: {results}", True)
            _log.AddLineBlank()

            Return results

        Catch ex As Exception
            _log.AddText($"An error occurred while setting property values on the user account {accountName}.{vbCrLf}" &
                    $"Names: {names}{vbCrLf}" &
                    $"Values: {values}{vbCrLf}" &
                    $"Error: {ex}", True)
            ' Any failure, whether from validation, loading, a single property or Save, is
            ' returned as a client fault that carries the original message.
            Throw New SoapException($"An error occurred calling SetUserProperty. {ex.Message}", SoapException.ClientFaultCode)
        End Try

    End Function

    ''' <summary>
    ''' Returns the current password security policy as one string of named values built by
    ''' KeyValuesToString. No identity check is made.
    ''' </summary>
    <WebMethod()>
    Public Function GetPasswordPolicySettings() As String

        InitialiseLog()
        _log.AddHeader1("GetPasswordPolicySettings")

        If Not VerifyNetworkConnection() Then
            Return Nothing
        End If

        Try
            ' The policy object in _passwordGPO is created and loaded only when the field is
            ' Nothing. Later calls on the same instance reuse the values already loaded and do not
            ' reload them.
            If _passwordGPO Is Nothing Then
                _log.AddText("Creating and calling GPOSettings.Load", True)
                _passwordGPO = New PasswordSecurityPolicy(_log)
                _passwordGPO.Load()
            End If

            ' Each key is added exactly once. Dictionary.Add throws on a duplicate key, so adding
            ' an entry with an existing name would make the method fail with a client fault.
            Dim results As New Dictionary(Of String, Object)
            results.Add("DisableSharedPasswordProtection", _passwordGPO.DisableSharedPasswordProtection)
            results.Add("DisableOnlineBreachDatabase", _passwordGPO.DisableOnlineBreachDatabase)
            results.Add("DisableCustomBlacklist", _passwordGPO.DisableCustomBlacklist)
            results.Add("DisallowNumericOnlyChanges", _passwordGPO.DisallowNumericOnlyChanges)
            results.Add("DisallowFirstOrLastNumeric", _passwordGPO.DisallowFirstOrLastNumeric)
            results.Add("EnablePassphrases", _passwordGPO.EnablePassphrases)
            results.Add("OverridePasswordCheckforNewAccounts", _passwordGPO.OverridePasswordCheckforNewAccounts)
            results.Add("MinLength", _passwordGPO.MinLength)
            results.Add("MaxLength", _passwordGPO.MaxLength)
            results.Add("MinLowerCaseChars", _passwordGPO.MinLowerCaseChars)
            results.Add("MinUpperCaseChars", _passwordGPO.MinUpperCaseChars)
            results.Add("MinNumericChars", _passwordGPO.MinNumericChars)
            results.Add("MinSpecialChars", _passwordGPO.MinSpecialChars)
            results.Add("MinUnicodeChars", _passwordGPO.MinUnicodeChars)
            results.Add("MaxRepeatingChars", _passwordGPO.MaxRepeatingChars)
            results.Add("MaxConsecutiveRepeatingChars", _passwordGPO.MaxConsecutiveRepeatingChars)
            results.Add("MaxSequentialChars", _passwordGPO.MaxSequentialChars)
            results.Add("AllowUsername", _passwordGPO.AllowUsername)
            results.Add("MaxAllowedUsernameCharacters", _passwordGPO.MaxAllowedUsernameCharacters)
            results.Add("MaxSequentialKeyBoardChars", _passwordGPO.MaxSequentialKeyBoardChars)
            results.Add("DisallowMonthAndDay", _passwordGPO.DisallowMonthandDay)
            results.Add("DisallowSpaces", _passwordGPO.DisallowSpaces)
            results.Add("DisableHeuristics", _passwordGPO.DisableHeuristics)
            results.Add("EnablePasswordPolicy", _passwordGPO.EnablePasswordPolicy)
            results.Add("ExceptionPolicyMinLength", _passwordGPO.ExceptionPolicyMinLength)
            results.Add("ExceptionPolicyEnableWindowsPasswordComplexity", _passwordGPO.ExceptionPolicyEnableWindowsPasswordComplexity)
            results.Add("ExceptionMaximumPasswordAge", _passwordGPO.ExceptionMaximumPasswordAge)

            ' The values go into the dictionary boxed as Object, and KeyValuesToString turns the
            ' whole dictionary into the single string that is returned.
            Dim resultsString As String = KeyValuesToString(results)
            _log.AddText($"returning result: {resultsString}", True)
            _log.AddLineBlank()

            Return resultsString

        Catch ex As Exception
            _log.AddText($"GetPasswordPolicySettings failed with exception. {ex}", True)
            Throw New SoapException($"An error occurred calling GetPasswordPolicySettings. {ex.Message}", SoapException.ClientFaultCode)

        End Try

    End Function

End Class
