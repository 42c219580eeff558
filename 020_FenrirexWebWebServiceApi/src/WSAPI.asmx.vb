Imports Fenrirex.Core
Imports System.IO
Imports System.Net
Imports System.Security.Principal
Imports System.Web.HttpContext
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports Fenrirex.PasswordSecurity
Imports System.Security.Cryptography.X509Certificates

#Region " Namespace "

<WebService(Namespace:="http://tempuri.org/")> _
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(false)> _
Partial Public Class WSAPI
    Inherits System.Web.Services.WebService

#End Region

#Region " Private Properties "

#Region " Log "
    ''' <summary>
    ''' An Instance of a Logfile Object.
    ''' </summary>
    Private Const LogfileName As String = "FenrirexWebService-{0}.log"
#End Region


#Region " PasswordGPO "
    ''' <summary>
    ''' Encapsulates the settings for Password Policy
    ''' and performs checks on passwords.
    ''' </summary>
    Private Shared _passwordGPO As PasswordSecurityPolicy
#End Region

#Region " PasswordCheck "
    ''' <summary>
    ''' An instance of the PasswordCheck object
    ''' </summary>
    Private Shared _passwordCheck As PasswordCheck
#End Region

#End Region

#Region " Web Methods "

#Region " PasswordHashExists "
    ''' <summary>
    ''' Checks to see if a Hash value exists on the Hash database.
    ''' </summary>
    ''' <param name="md4Hash">The HASH value to be checked against the database.</param>
    ''' <param name="dnsDomain">The Active Directory domain</param>
    ''' <returns>True if the value exists otherwise return false.</returns>
    <WebMethod> _
    Public Function PasswordHashExists(ByVal md4Hash As String, ByVal dnsDomain As String) As Boolean
        InitialiseLog()
        _log.AddHeader1("PasswordHashExists")
        _log.AddText("Received Values               md4Hash: " & Logfile.FormatPassword(md4Hash, ""), True)
        _log.AddText("                            dnsDomain: " & dnsDomain, True)

        ' First verify we are connected to the Network.
        If Not VerifyNetworkConnection() Then
            Return False
        End If

        _log.AddText(String.Format("Identity.Name: {0}", Current.User.Identity.Name), True)
        _log.AddText(String.Format("Identity.IsAuthenticated: {0}", Current.User.Identity.IsAuthenticated), True)

        ' Make sure we are authenticated from the client.
        If Not Current.User.Identity.IsAuthenticated Then
            ' Return a alternate error message to the caller.
            ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
            Return False
        End If

        ' Make sure the identity has the appropriate access rights.
        If Not EnterpriseDomainControllerRights(False) AndAlso Not AdminRights(False) Then
            ReturnHTTPStatusCode403("PasswordHashExists")
            Return False
        End If

        ' Get the result and return from this function call.
        Dim result As Boolean

        Dim globalSettings As GlobalSettings = Singleton.Instance.GetGlobalSettings()

        ' Set up a try catch block so we can raise this error to AL Support.
        Try
            ' Is the PasswordFilter running for the current domain?
            If globalSettings.PsmEnabledDomains.Contains(dnsDomain.ToLower()) Then
                ' Yes, continue.
                _log.AddText("Domain is enabled for PSM", True)
                _log.AddText("Creating HashDatabase", True)
                Using hashDatabase As New Fenrirex.Core.HashDatabase(dnsDomain, _log)
                    If hashDatabase.DatabaseExists() Then
                        ' The database exists, load it.
                        _log.AddText("Exists, Loading database", True)
                        hashDatabase.Load()
                        _log.AddText(String.Format("Loaded: {0}", hashDatabase.Loaded), True)
                        If hashDatabase.Loaded Then
                            ' Look up the current PWD Hash in the database.
                            _log.AddText("Calling HashExists", True)
                            result = hashDatabase.HashExists(md4Hash)
                        Else
                            ' For some reason the Hash database could not be loaded.
                            _log.AddText("Hash database could not be loaded.", True)
                            result = False
                        End If
                    Else
                        ' For some reason the Hash database does not exist for this domain.
                        _log.AddText("Hash database does not exist.", True)
                        result = False
                    End If
                End Using

                _log.AddText(String.Format("The identity {0} queried a hash entry in the domain {1}.", GetCurrentIdentityName(), dnsDomain), True)
                EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} queried a hash entry in the domain {1}.", GetCurrentIdentityName(), dnsDomain), EventLogEntryType.Information, 1653)
            Else
                _log.AddText("Fenrirex Password Policy is not enabled, nothing to do.", True)
            End If
            _log.AddText(String.Format("result: {0}", result), True)
            _log.AddLineBlank()
            Return result
        Catch ex As Exception
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred accessing the Hash Database.{0}{1}", ControlChars.CrLf, ex.Message), EventLogEntryType.Error, 3653)
            _log.AddText(String.Format("Error: {0}", ex.Message), True)
            Throw ex
        End Try
    End Function

#End Region

#Region " AddUserPasswordHash "
    ''' <summary>
    ''' Add a user password hash for the specified user.
    ''' </summary>
    ''' <param name="userGuid">The Guid for the user account</param>
    ''' <param name="md4Hash">The hash value</param>
    ''' <param name="dnsDomain">The domain name component (DNS Root Domain) of the Active Directory</param>
    ''' <returns>True if successful or False.</returns>
    <WebMethod()> _
    Public Function AddUserPasswordHash(ByVal userGuid As String, ByVal md4Hash As String, ByVal dnsDomain As String) As Boolean
        InitialiseLog()
        _log.AddHeader1("AddUserPasswordHash")
        _log.AddText("Received Values              userGUID: " & userGuid, True)
        _log.AddText("                              md4Hash: " & Logfile.FormatPassword(md4Hash, ""), True)
        _log.AddText("                            dnsDomain: " & dnsDomain, True)

        ' First verify we are connected to the Network.
        If Not VerifyNetworkConnection() Then
            Return False
        End If

        _log.AddText(String.Format("Identity.Name: {0}", Current.User.Identity.Name), True)
        _log.AddText(String.Format("Identity.IsAuthenticated: {0}", Current.User.Identity.IsAuthenticated), True)

        ' Make sure we are authenticated from the client.
        If Not Current.User.Identity.IsAuthenticated Then
            ' Return a alternate error message to the caller.
            ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
            Return False
        End If

        ' Make sure the identity has the appropriate access rights.
        If Not EnterpriseDomainControllerRights(False) AndAlso Not AdminRights(False) Then
            ReturnHTTPStatusCode403("SaveHash")
            Return False
        End If

        ' Get the result and return from this function call.
        Dim result As Boolean

        Dim globalSettings As GlobalSettings = Singleton.Instance.GetGlobalSettings()

        ' Set up a try catch block so we can raise this error to AL Support.
        Try
            ' Is the PasswordFilter running for the current domain?
            If globalSettings.PsmEnabledDomains.Contains(dnsDomain.ToLower()) Then
                ' Yes, continue.
                _log.AddText("Domain is enabled for PSM", True)
                _log.AddText("Creating HashDatabase", True)
                Using hashDatabase As New Fenrirex.Core.HashDatabase(dnsDomain, _log)
                    If hashDatabase.DatabaseExists() Then
                        ' The database exists, load it.
                        _log.AddText("Exists, Loading database", True)
                        hashDatabase.Load()
                        _log.AddText(String.Format("Loaded: {0}", hashDatabase.Loaded), True)
                        If hashDatabase.Loaded Then
                            ' Add the current PWD Hash to the database for this user.
                            _log.AddText("Calling AddUserEntry", True)
                            result = hashDatabase.AddUserHash(userGuid, md4Hash, True)

                            If result Then
                                _log.AddText(String.Format("The identity {0} added a hash entry for the userGUID {1} to the domain {2}.", GetCurrentIdentityName(), userGuid, dnsDomain), True)
                                EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} added a hash entry for the userGUID {1} to the domain {2}.", GetCurrentIdentityName(), userGuid, dnsDomain), EventLogEntryType.Information, 1654)
                            Else
                                _log.AddText(String.Format("The identity {0} was not able to add the hash entry {1} for the userGUID {2} to the domain {3}.", GetCurrentIdentityName(), Logfile.FormatPassword(md4Hash, ""), userGuid, dnsDomain), True)
                                EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} was not able to add the hash entry {1} for the userGUID {2} to the domain {3}.", GetCurrentIdentityName(), Logfile.FormatPassword(md4Hash, ""), userGuid, dnsDomain), EventLogEntryType.Information, 2655)
                            End If
                        Else
                            ' For some reason the Hash database could not be loaded.
                            Throw New ApplicationException("Unable to load the hash database.")
                        End If

                    Else
                        ' The database is not enabled.
                        _log.AddText(String.Format("The hash for the userGUID {0} was not added to the domain {1} as the hash database is not enabled on the domain.", userGuid, dnsDomain), True)
                        result = False
                    End If

                End Using
            Else
                _log.AddText("Fenrirex Password Policy is not enabled, nothing to do.", True)
            End If
            _log.AddText(String.Format("result: {0}", result), True)
            _log.AddLineBlank()
            Return result
        Catch ex As Exception
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred accessing the Hash Database.{0}{1}", ControlChars.CrLf, ex.Message), EventLogEntryType.Error, 3654)
            _log.AddText(String.Format("Error: {0}", ex.Message), True)
            Throw ex
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Asks the server service, over its licence pipe, for the authentication server's licence
    ''' (the product that workstation logon and the VPN server are sold under). A service that
    ''' can't be reached counts as no licence.
    ''' </summary>
    Private Function IsServerLicenceValid() As Boolean
        Try
            Using licenceClient = Singleton.Instance.GetWindowsServiceLicenceChannel()
                Return licenceClient.Proxy.IsLicenceValid(LicenceProducts.Mfa)
            End Using
        Catch ex As Exception
            _log.AddText(String.Format("The licence could not be checked: {0}", ex.Message), True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Get the running version of the server.
    ''' </summary>
    ''' <returns>A string value representing the current installed version</returns>
    <WebMethod()> _
    Public Function GetServerVersion() As String
        InitialiseLog()
        _log.AddHeader1("GetServerVersion")

        ' First verify we are connected to the Network.
        If Not VerifyNetworkConnection() Then
            Return Nothing
        End If

        If IsServerLicenceValid() Then
            Dim version As String = (GetType(Fenrirex.Core.Common)).Assembly.GetName.Version.ToString

            _log.AddText(String.Format("Returning version {0}", version), True)
            _log.AddLineBlank()

            Return version
        Else
            _log.AddText("Licence is not valid.", True)

            ' Return a alternate error message to the caller.
            ReturnHTTPStatusCode(503, "Licence could not be validated.")

            _log.AddLineBlank()
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Authenticates an Active Directory password.
    ''' </summary>
    ''' <param name="accountName">The user name of the User account.</param>
    ''' <param name="password">The password of the User account.</param>
    ''' <returns>A <see cref="Boolean">Boolean</see> value indicating if password is valid or not.</returns>
    ''' <remarks>Calling this method increments Incorrect OTP attempts if the password is invalid. It also change the LastLogonTime stamp</remarks>
    <WebMethod()> _
    Public Function ValidateAdPassword(ByVal accountName As String, ByVal password As String) As Boolean
        InitialiseLog()
        _log.AddHeader1("ValidateAdPassword")
        _log.AddText("Received Values           accountName: " & accountName, True)
        ' We don't want to write the password to the log unless in DEBUG mode.
        _log.AddText("                             password: " & Logfile.FormatPassword(password, ""), True)

        ' First verify we are connected to the Network.
        If Not VerifyNetworkConnection() Then
            Return False
        End If

        ' This is just used for logging, so we know the identity.
        Dim idName As String = GetCurrentIdentityName()
        _log.AddText(String.Format("idName: {0}", idName), True)

        ' Make sure we are authenticated against the network.
        If Current.User.Identity.IsAuthenticated() Then
            _log.AddText("IsAuthenticated: True", True)
        Else
            ' Return a alternate error message to the caller.
            ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
            Return False
        End If

        ' Get the result and return from this function call.
        Dim result As Boolean = False
        Try
            If String.IsNullOrEmpty(accountName) Then
                Throw New ArgumentNullException("accountName", "Value cannot be empty")
            End If
            If String.IsNullOrEmpty(password) Then
                Throw New ArgumentNullException("password", "Value cannot be empty")
            End If


            ' Get the current Core.User, but forget the workstationID. We will detect and set this
            ' ourselves based on the currently authenicated windows security identity.
            _log.AddText("Getting user", True)
            Using accountUser As User = GetCoreUserBasic(accountName)

                If accountUser.ExistsAD Then
                    _log.AddText(String.Format("Calling user.ValidateADPassword({0})", Logfile.FormatPassword(password, "")), True)
                    result = accountUser.ValidateADPassword(password) = AbstractEngine.ValidateCredentialResults.ValidCredentials
                Else
                    _log.AddText("The specified account does not exist in Active Directory.", True)
                End If
            End Using
            _log.AddText(String.Format("validPassword: {0}", result), True)
            _log.AddLineBlank()

            Return result
        Catch ex As Exception
            _log.AddText(String.Format("Calling ValidateAdPassword failed with exception. {0}", ex), True)
            Throw New SoapException(String.Format("An error occurred calling ValidateAdPassword. {0}", ex.Message), SoapException.ServerFaultCode)
        End Try
    End Function

#Region " VerifyRadiusUser "

    ''' <summary>
    ''' Authenticates a RADIUS user and returns a <see cref="RadiusReturnData">RadiusReturnData</see> object.
    ''' </summary>
    ''' <param name="accountName">The Radius user account name.</param>
    ''' <param name="passcode">The current OTP password held by the user.</param>
    ''' <param name="IPAddress">The IP Address used by the user account.</param>
    ''' <returns>A <see cref="RadiusReturnData">RadiusReturnData</see> object.</returns>
    <WebMethod()> _
    Public Function AuthenticateRadius(ByVal accountName As String, ByVal passcode As String, ByVal IPAddress As String) As RadiusReturnData
        InitialiseLog()
        _log.AddHeader1("AuthenticateRadius")
        _log.AddText("Received Values           accountName: " & accountName, True)
        ' We don't want to write the password to the log unless in DEBUG mode.
        _log.AddText("                             passcode: " & Logfile.FormatPassword(passcode, ""), True)
        _log.AddText("                            IPAddress: " & IPAddress, True)

        ' First verify we are connected to the Network.
        If Not VerifyNetworkConnection() Then
            Return Nothing
        End If

        Dim radiusAuthResult As New RadiusReturnData
        radiusAuthResult.RadiusReturnCode = RadiusRfcCodes.AccessReject
        If String.IsNullOrEmpty(accountName) Then
            Throw New ArgumentNullException("accountName", "Value cannot be empty")
        End If
        If String.IsNullOrEmpty(passcode) Then
            Throw New ArgumentNullException("passcode", "Value cannot be empty")
        End If
        If String.IsNullOrEmpty(IPAddress) Then
            Throw New ArgumentNullException("IPAddress", "Value cannot be empty")
        End If

        Try
            _log.AddText("Calling GetGlobalSettings", True)
            Dim globalSettings As GlobalSettings = Singleton.Instance.GetGlobalSettings()

            _log.AddText("Creating Authenticate object", True)
            Dim Authenticator As New Authenticate(_log, globalSettings)

            ' Get the result and return from this function call.
            ' NOTE: Calling VerifyTransaction increments Incorrect OTP attempts if the passcode is invalid. It also change the LastLogonTime stamp.
            _log.AddText("Calling AuthenticateRadius", True)
            radiusAuthResult = Authenticator.AuthenticateRadiusAccount(accountName, passcode, IPAddress, "0.0.0.0")
            _log.AddText(String.Format("RadiusReturnCode: {0}", radiusAuthResult.RadiusReturnCode), True)
        Catch ex As Exception
            _log.AddText(String.Format("Calling VerifyRadiusUser failed with exception. {0}", ex), True)
            Throw New SoapException(String.Format("An error occurred calling VerifyRadiusUser. {0}", ex.Message), SoapException.ServerFaultCode)
        End Try

        _log.AddText("Retuning RADIUS Data", True)
        _log.AddLineBlank()

        Return radiusAuthResult
    End Function

#End Region

#Region " AuthenticateUser "
    ''' <summary>
    ''' Authenticate a user
    ''' </summary>
    ''' <param name="accountName">The name of the User account requesting authentication.</param>
    ''' <param name="passcode">One Time Password held by the user.</param>
    ''' <returns>A <see cref="LogonReturnCodes">LogonReturnCode</see></returns>
    ''' <remarks>Calling this method increments Incorrect OTP attempts if the passcode is invalid. It also change the LastLogonTime stamp.</remarks>
    <WebMethod()> _
    Public Function AuthenticateUser(ByVal accountName As String, ByVal passcode As String) As Integer
        InitialiseLog()
        _log.AddHeader1("AuthenticateUser")
        _log.AddText("Received Values           accountName: " & accountName, True)
        ' We don't want to write the password to the log unless in DEBUG mode.
        _log.AddText("                             passcode: " & Logfile.FormatPassword(passcode, ""), True)

        ' First verify we are connected to the Network.
        If Not VerifyNetworkConnection() Then
            Return Nothing
        End If

        Try
            If String.IsNullOrEmpty(accountName) Then
                Throw New ArgumentNullException("accountName", "Value cannot be empty")
            End If

            Dim globalSettings As GlobalSettings = GetCoreGlobalSettings()
            _log.AddText("Getting user", True)
            Using accountUser As User = GetCoreUserProtected(accountName)

                Try
                    Dim Authenticator As New Authenticate(_log, globalSettings)

                    ' Get the result and return from this function call.
                    ' NOTE: Calling VerifyTransaction increments Incorrect OTP attempts if the passcode is invalid. It also change the LastLogonTime stamp.
                    _log.AddText("Calling VerifyTransaction", True)
                    Dim authresponse As LogonReturnCodes = Authenticator.VerifyTransaction(accountUser, passcode, String.Empty).Item1
                    _log.AddText(String.Format("authResponse: {0}", authresponse), True)
                    _log.AddLineBlank()

                    Return authresponse
                Catch ex As Exception
                    _log.AddText(String.Format("Calling VerifyTransaction failed with exception. {0}", ex), True)
                    Throw New ApplicationException(String.Format("Calling VerifyTransaction failed with exception. {0}", ex.Message), ex)
                End Try

            End Using
        Catch ex As Exception
            Throw New SoapException(String.Format("An error occurred calling AuthenticateUser. {0}", ex.Message), SoapException.ServerFaultCode)
        End Try
    End Function

#End Region


#Region " AuthenticateUserAdPasswordless "

    ''' <summary>
    ''' Authenticate a user, calls AD password less.
    ''' </summary>
    ''' <param name="accountName">The name of the User account requesting authentication.</param>
    ''' <param name="passcode">One Time Password held by the user.</param>
    ''' <param name="base64Cert">The public key from a X509 certificate.</param>
    ''' <returns>A string containing LogonReturnCodes and AD password</returns>
    ''' <remarks>Calling this method increments Incorrect OTP attempts if the passcode is invalid. It also changes the LastLogonTime stamp.</remarks>
    <WebMethod()> _
    Public Function AuthenticateUserAdPasswordless(ByVal accountName As String, ByVal passcode As String, ByVal base64Cert As String) As String
        InitialiseLog()
        _log.AddHeader1("AuthenticateUserAdPasswordless")
        _log.AddText("Received Values           accountName: " & accountName, True)
        ' We don't want to write the password to the log unless in DEBUG mode.
        _log.AddText("                             passcode: " & Logfile.FormatPassword(passcode, ""), True)
        _log.AddText("                           base64Cert: " & base64Cert, True)

        ' First verify we are connected to the Network.
        If Not VerifyNetworkConnection() Then
            Return Nothing
        End If

        Try
            If String.IsNullOrEmpty(accountName) Then
                Throw New ArgumentNullException("accountName", "Value cannot be empty")
            End If

            If String.IsNullOrEmpty(base64Cert) Then
                Throw New ArgumentNullException("base64Cert", "Value cannot be empty")
            End If

            ' Initialise the result of the function.
            Dim result As String
            Dim globalSettings As GlobalSettings = GetCoreGlobalSettings()
            _log.AddText("Getting user", True)
            Dim accountUser As User = GetCoreUserProtected(accountName)

            Try
                Dim Authenticator As New Authenticate(_log, globalSettings)

                ' Get the result and return from this function call.
                ' NOTE: Calling VerifyTransaction increments Incorrect OTP attempts if the passcode is invalid. It also changes the LastLogonTime stamp.
                _log.AddText("Calling VerifyTransaction", True)
                Dim authresponse As LogonReturnCodes = Authenticator.VerifyTransaction(accountUser, passcode, String.Empty).Item1
                _log.AddText(String.Format("authResponse: {0}", authresponse), True)

                result = CInt(authresponse).ToString
                If result.Length = 1 Then
                    result = result.PadLeft(2, "0"c)
                End If
                result &= ","
                _log.AddText(String.Format("returnString: {0}", result), True)

                If authresponse = LogonReturnCodes.Success Then
                    _log.AddText("Getting Online Vault AD Password.", True)

                    Dim securePassword As String = String.Empty
                    Try
                        securePassword = accountUser.GetOnlineVaultAdPassword(base64Cert)
                        _log.AddText(String.Format("securePassword: {0}", Logfile.FormatPassword(securePassword, "")), True)

                    Catch ex As Exception
                        _log.AddText(String.Format("Error: {0}", ex.Message), True)
                    Finally
                        result = String.Format("{0}{1}", result, securePassword)
                    End Try


                End If

                _log.AddText(String.Format("Returning: {0}", Logfile.FormatPassword(result, "")), True)
                _log.AddLineBlank()

                Return result
            Catch ex As Exception
                _log.AddText(String.Format("Calling VerifyTransaction failed with exception. {0}", ex), True)
                Throw New ApplicationException(String.Format("Calling VerifyTransaction failed with exception. {0}", ex.Message), ex)
            Finally
                If accountUser IsNot Nothing Then accountUser.Dispose()
                accountUser = Nothing
            End Try
        Catch ex As Exception
            Throw New SoapException(String.Format("An error occurred calling AuthenticateUser. {0}", ex.Message), SoapException.ServerFaultCode)
        End Try
    End Function

#End Region


#Region " VerifyTransaction "
    ''' <summary>
    ''' Verifies a users passcode
    ''' </summary>
    ''' <param name="accountName">A user name or email address. </param>
    ''' <param name="passcode">The passcode to check.</param>
    ''' <param name="transactionData">The transaction data for which a passcode is being validated.</param>
    ''' <returns>A <see cref="LogonReturnCodes">LogonReturnCode</see></returns>
    ''' <remarks>Calling this method increments Incorrect OTP attempts if the passcode is invalid. It also change the LastLogonTime stamp.</remarks>
    <WebMethod()> _
    Public Function VerifyTransaction(ByVal accountName As String, ByVal passcode As String, ByVal transactionData As String) As Integer
        InitialiseLog()
        _log.AddHeader1("VerifyTransaction")
        _log.AddText("Received Values           accountName: " & accountName, True)
        ' We don't want to write the password to the log unless in DEBUG mode.
        _log.AddText("                             passcode: " & Logfile.FormatPassword(passcode, ""), True)
        _log.AddText("                      transactionData: " & transactionData, True)

        ' First verify we are connected to the Network.
        If Not VerifyNetworkConnection() Then
            Return Nothing
        End If

        Try
            If String.IsNullOrEmpty(accountName) Then
                Throw New ArgumentNullException("accountName", "Value cannot be empty")
            End If

            Dim globalSettings As GlobalSettings = GetCoreGlobalSettings()
            _log.AddText("Getting user", True)
            Using accountUser As User = GetCoreUserProtected(accountName)

                Try
                    Dim Authenticator As New Authenticate(_log, globalSettings)

                    ' Get the result and return from this function call.
                    ' NOTE: Calling VerifyTransaction increments Incorrect OTP attempts if the passcode is invalid. It also change the LastLogonTime stamp.
                    _log.AddText("Calling VerifyTransaction", True)
                    Dim authresponse As LogonReturnCodes = Authenticator.VerifyTransaction(accountUser, passcode, transactionData).Item1
                    _log.AddText(String.Format("authResponse: {0}", authresponse), True)
                    _log.AddLineBlank()

                    Return authresponse
                Catch ex As Exception
                    _log.AddText(String.Format("Calling VerifyTransaction failed with exception. {0}", ex), True)
                    Throw New ApplicationException(String.Format("Calling VerifyTransaction failed with exception. {0}", ex.Message), ex)
                End Try

            End Using
        Catch ex As Exception
            Throw New SoapException(String.Format("An error occurred calling VerifyTransaction. {0}", ex.Message), SoapException.ClientFaultCode)
        End Try
    End Function

#End Region

#Region " WebPortalVerifyOTP "
    ''' <summary>
    ''' Verifies a users passcode
    ''' </summary>
    ''' <param name="accountName">A user name or email address. </param>
    ''' <param name="passcode">The passcode to check.</param>
    ''' <returns>A <see cref="LogonReturnCodes">LogonReturnCode</see></returns>
    ''' <remarks>Calling this method increments Incorrect OTP attempts if the passcode is invalid. It also change the LastLogonTime stamp.</remarks>
    <WebMethod()> _
    Public Function WebPortalVerifyOTP(ByVal accountName As String, ByVal passcode As String) As Integer
        InitialiseLog()
        _log.AddHeader1("WebPortalVerifyOTP")
        _log.AddText("Received Values           accountName: " & accountName, True)
        ' We don't want to write the password to the log unless in DEBUG mode.
        _log.AddText("                             passcode: " & Logfile.FormatPassword(passcode, ""), True)

        ' First verify we are connected to the Network.
        If Not VerifyNetworkConnection() Then
            Return Nothing
        End If

        Try
            If String.IsNullOrEmpty(accountName) Then
                Throw New ArgumentNullException("accountName", "Value cannot be empty")
            End If

            Dim globalSettings As GlobalSettings = GetCoreGlobalSettings()
            _log.AddText("Getting user", True)
            Using accountUser As User = GetCoreUserProtected(accountName)
                If Not accountUser.Exists Then
                    Throw New ArgumentException("The specified user does not exist.")
                End If

                Try
                    Dim Authenticator As New Authenticate(_log, globalSettings)

                    ' Get the result and return from this function call.
                    ' NOTE: Calling VerifyTransaction increments Incorrect OTP attempts if the passcode is invalid. It also change the LastLogonTime stamp.
                    _log.AddText("Calling WebPortalVerifyOTP", True)
                    Dim authresponse As LogonReturnCodes = Authenticator.VerifyTransaction(accountUser, passcode, String.Empty).Item1
                    _log.AddText(String.Format("authResponse: {0}", authresponse), True)
                    _log.AddLineBlank()

                    Return authresponse
                Catch ex As Exception
                    _log.AddText(String.Format("Calling WebPortalVerifyOTP failed with exception. {0}", ex), True)
                    Throw New ApplicationException(String.Format("Calling WebPortalVerifyOTP failed with exception. {0}", ex.Message), ex)
                End Try

            End Using
        Catch ex As Exception
            Throw New SoapException(String.Format("An error occurred calling WebPortalVerifyOTP. {0}", ex.Message), SoapException.ClientFaultCode)
        End Try
    End Function

#End Region

#Region " SendRealTimeToken "
    ''' <summary>
    ''' Sends a real time token to the user account.
    ''' </summary>
    ''' <param name="accountName">The unique [User name]</param>
    ''' <returns>A <see cref="LogonReturnCodes">LogonReturnCodes</see></returns>
    <WebMethod()> _
    Public Function SendRealTimeToken(ByVal accountName As String) As Integer
        InitialiseLog()
        _log.AddHeader1("SendRealTimeToken")
        _log.AddText("Received Values           accountName: " & accountName, True)

        ' First verify we are connected to the Network.
        If Not VerifyNetworkConnection() Then
            Return Nothing
        End If

        Try
            If String.IsNullOrEmpty(accountName) Then
                Throw New ArgumentNullException("accountName", "Value cannot be empty")
            End If

            ' Get the global settings.
            _log.AddText("Getting Global Settings", True)
            Dim globalSettings As GlobalSettings = GetCoreGlobalSettings()

            ' Get the User object.
            _log.AddText("Getting user", True)
            Using accountUser As User = GetCoreUserProtected(accountName)
                If Not accountUser.Exists Then
                    Throw New ArgumentException("The specified account does not exist.")
                End If
                _log.AddText("Getting authenticate", True)
                Dim Authenticator As New Authenticate(_log, globalSettings)

                ' Send the 2fa token to the user account.
                _log.AddText("Calling Send2FARealTimeToken", True)
                Dim authresponse As LogonReturnCodes = Authenticator.Send2FARealTimeToken(accountUser, Core.ApplicationProviderLibraries.All)

                _log.AddText("result: " & CStr(CInt(authresponse)), True)
                _log.AddLineBlank()

                Return authresponse
            End Using
        Catch ex As Exception
            _log.AddText(String.Format("An error occurred while attempting to send a Realtime Token to the user account {0} as follows:{1}", accountName, ControlChars.CrLf) & _
                         String.Format("Username: {0}{1}", accountName, ControlChars.CrLf) & _
                         String.Format("Error: {0}", ex), True)

            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred while attempting to send a Realtime Token to the user account {0} as follows:{1}", accountName, ControlChars.CrLf) & _
                                String.Format("Username: {0}{1}", accountName, ControlChars.CrLf) & _
                                String.Format("Error: {0}", ex.Message), EventLogEntryType.Error, 4113)
            Throw New SoapException(String.Format("An error occurred calling SendRealTimeToken. {0}", ex.Message), SoapException.ClientFaultCode)
        End Try
    End Function
#End Region

#Region " SendRealTimeTokenbyProduct "
    ''' <summary>
    ''' Sends a real time token to the user account for the specified product.
    ''' </summary>
    ''' <param name="accountName">The unique [User name]</param>
    ''' <param name="product">The product requesting the token.</param>
    ''' <returns>A <see cref="LogonReturnCodes">LogonReturnCodes</see></returns>
    <WebMethod()> _
    Public Function SendRealTimeTokenbyProduct(ByVal accountName As String, ByVal product As Core.ApplicationProviderLibraries) As Integer
        InitialiseLog()
        _log.AddHeader1("SendRealTimeTokenbyProduct")
        _log.AddText("Received Values           accountName: " & accountName, True)
        _log.AddText("                              product: " & product.ToString, True)

        ' First verify we are connected to the Network.
        If Not VerifyNetworkConnection() Then
            Return Nothing
        End If

        Try
            If String.IsNullOrEmpty(accountName) Then
                Throw New ArgumentNullException("accountName", "Value cannot be empty")
            End If

            ' Get the global settings.
            _log.AddText("Getting Global Settings", True)
            Dim globalSettings As GlobalSettings = GetCoreGlobalSettings()

            ' Get the User object.
            _log.AddText("Getting user", True)
            Using accountUser As User = GetCoreUserProtected(accountName)
                If Not accountUser.Exists Then
                    Throw New ArgumentException("The specified account does not exist.")
                End If
                _log.AddText("Getting authenticate", True)
                Dim Authenticator As New Authenticate(_log, globalSettings)

                ' Send the 2fa token to the user account.
                _log.AddText("Calling Send2FARealTimeToken", True)
                Dim authresponse As LogonReturnCodes = Authenticator.Send2FARealTimeToken(accountUser, product)

                _log.AddText(String.Format("result: {0}", authresponse), True)
                _log.AddLineBlank()

                Return authresponse
            End Using
        Catch ex As Exception
            _log.AddText(String.Format("An error occurred while attempting to send a Realtime Token to the user account {0} as follows:{1}", accountName, ControlChars.CrLf) & _
                         String.Format("Username: {0}{1}", accountName, ControlChars.CrLf) & _
                         String.Format("Error: {0}", ex), True)

            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("An error occurred while attempting to send a Realtime Token to the user account {0} as follows:{1}", accountName, ControlChars.CrLf) & _
                                String.Format("Username: {0}{1}", accountName, ControlChars.CrLf) & _
                                String.Format("Error: {0}", ex.Message), EventLogEntryType.Error, 4114)
            Throw New SoapException(String.Format("An error occurred calling SendRealTimeTokenbyProduct. {0}", ex.Message), SoapException.ClientFaultCode)
        End Try
    End Function
#End Region

#End Region

End Class
