' Connects the program to Active Directory as a concrete AbstractConnection, with a Log set up in
' the constructor and a domain controller manager shared by every method. LoadAccountDetails turns
' a caller-supplied account identifier into fields on a User, asking the manager to resolve
' domains and domain controllers where the identifier lacks them. TestDirectoryConnection and
' IsDirectoryAdmin report on directory health and permissions, with IsDirectoryAdmin retrying once
' after resetting the manager when a COM error suggests an unreachable server. LoadSymmetricKey
' fills _symmetricKey by decrypting the stored secured key with the configured server
' certificate's private key.
Imports System.DirectoryServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Xml.Serialization
Imports Fenrirex.Core.ActiveDirectoryTools
Imports Newtonsoft.Json

Partial Public Class ActiveDirectoryConnection
    Inherits AbstractConnection

#Region "Members"

    Public Const RealmsContainerName As String = "Realms"

    ''' <summary>
    ''' Represents the name of the XML data configuration attribute.
    ''' </summary>
    Public Const CustomLDAPAttributeXml As String = "carLicense"

    ''' <summary>
    ''' Represents the name of the Active/InActive attribute.
    ''' </summary>
    Public Const CustomLDAPAttributeEnabled As String = "mhsORAddress"

    ' ReSharper disable once InconsistentNaming
    Public Const CustomLDAPAttributeXmlExternal As String = "wbemPath"

    Public Const CustomLDAPAttributeEnabledExternal As String = "extensionName"

    Public Const FenrirexServerServiceConnectionPointGuid As String = "53cece00-02a1-4b49-9d5e-f3303e432356"
    Public Const FenrirexDcAgentServiceConnectionPointGuid As String = "0bc2c265-2506-4cd7-aac5-d22e821bab5f"

    Public Const FenrirexServerCertFriendlyName As String = "Fenrirex Server Cert"
    Public Const FenrirexIdpSigningCertFriendlyName As String = "Fenrirex IdP Signing Cert"

    Public Const GlobalSettingGuid As String = "786549e0-3c93-45c7-9496-ea2e5c0616a3"
    Private Const AdministratorHitGuid As String = "a23b2c4a-9134-44f8-ae64-ebdd64161a70"
    Private Const OperatorHitGuid As String = "0207a652-5d14-43ac-876c-ddbd47337892"

    ''' <summary>
    ''' Composite format string: the {0} placeholder must be supplied when the name is formatted, so
    ''' each formatted value yields its own log file name.
    ''' </summary>
    Private Const LogfileName As String = "FenrirexActiveDirectoryConnection-{0}.log"

    ' ReSharper disable once UnusedMember.Private
    Private Const LdapAttributeName As String = "serviceBindingInformation"

    Private _globalsettingsDirectoryEntry As DirectoryEntry
    Private _domainControllerManager As DomainControllerManager
    ''' <summary>
    ''' Set only by LoadSymmetricKey: the decrypted key, or String.Empty when no secured key is
    ''' configured.
    ''' </summary>
    Private _symmetricKey As String ' SymmetricKey
    Private _sidEnterpriseAdmins As System.Security.Principal.SecurityIdentifier
    ''' <summary>
    ''' Created at declaration, so it is never Nothing even before anything is added.
    ''' </summary>
    Private _sidDomainAdmins As New Dictionary(Of String, System.Security.Principal.SecurityIdentifier)
    Private _adUsernameCustomAttribute As String

    Private _keys As List(Of String)

    ''' <summary>
    ''' Shared, so this one lock object is common to every instance of the class, not per
    ''' connection.
    ''' </summary>
    Private Shared ReadOnly _lock As Object = New Object
    Private _mustSaveGlobalSettings As Boolean

#End Region

    ''' <summary>
    ''' The log is initialised before anything else so that every later Log call in this constructor
    ''' and in the other methods has somewhere to write.
    ''' </summary>
    Public Sub New()

        InitialiseLog()
        Log.AddHeader1("New ActiveDirectoryConnection")
        Log.AddText("Creating Domain Controller Manager", True, ".ctor")
        ' IsDirectoryAdmin calls Reset on this reference, so a reset affects every later lookup
        ' made through this field.
        _domainControllerManager = Singleton.Instance().GetDomainControllerManager()
        _keys = New List(Of String)
        Log.AddText("New ActiveDirectoryConnection Complete", True, ".ctor")
    End Sub

    ''' <summary>
    ''' Has three outcomes: no secured key sets the key to String.Empty; no certificate logs and
    ''' leaves _symmetricKey at whatever value it already held; otherwise the key is decrypted or a
    ''' cryptographic exception is thrown. globalSettings is read directly, so the caller must pass
    ''' an object, not Nothing.
    ''' </summary>
    Private Sub LoadSymmetricKey(ByVal globalSettings As GlobalSettings)
        Log.AddHeader2("LoadSymmetricKey")
        Log.AddText($"Received Values globalSettings exists: {(globalSettings IsNot Nothing)}", True, "LoadSymmetricKey")
        If String.IsNullOrEmpty(globalSettings.SecuredSymmetricKey) Then
            Log.AddText("Unable to load Symmetric Key as no Secured Symmetric Key has been configured.", True, "LoadSymmetricKey")
            _symmetricKey = String.Empty

        ElseIf String.IsNullOrEmpty(globalSettings.FenrirexServerCertificate) Then
            Log.AddText("Unable to load Symmetric Key as no certificate has been configured.", True, "LoadSymmetricKey")
        Else
            ' The Using block disposes the crypto helper on every exit, including each of the
            ' three Throw statements below.
            Using cert As New AsymmetricCrypto
                Log.AddText("Loading base64cert", True, "LoadSymmetricKey")
                Try
                    cert.FromBase64Cert(globalSettings.FenrirexServerCertificate)
                Catch ex As Exception
                    Log.AddText($"Error loading base64 cert. {ex}", True, "LoadSymmetricKey")
                    ' ReSharper disable once NotResolvedInText
                    Throw New System.Security.Cryptography.CryptographicException("The data stored for the Authenticaiton Server Certificate is not valid Base64 certificate information.")
                End Try
                Log.AddText("Reload Certificate From Store", True, "LoadSymmetricKey")
                ' The reload happens before HasPrivateKey is read, so the check below reflects the
                ' certificate as reloaded from the store rather than as decoded from base64.
                cert.ReloadCertificateFromStore()
                Log.AddText($"HasPrivateKey: {cert.HasPrivateKey}", True, "LoadSymmetricKey")
                If cert.HasPrivateKey Then
                    Log.AddText("Decrypting SymmetricKey", True, "LoadSymmetricKey")
                    Try
                        _symmetricKey = cert.DecryptString(globalSettings.SecuredSymmetricKey)
                    Catch ex As Exception
                        Throw New System.Security.Cryptography.CryptographicException($"The currently configured Authentication Server Certificate cannot be used to access the symmetric key. Thumbprint: {cert.Certificate.Thumbprint}")
                    End Try
                    Log.AddText($"SymmetricKey length: {_symmetricKey.Length}", True, "LoadSymmetricKey")

                Else
                    Dim unexistingKeyMessage As String
                    ' The two messages differ only in their first sentence: whether the
                    ' certificate was found in the store without a usable private key, or not
                    ' found at all.
                    If cert.IsCertificateInStore Then
                        unexistingKeyMessage = $"Unable to access the private key for the currently configured Authentication Server Certificate.{vbCrLf}{vbCrLf}" &
                            $"Install the following certificate, including its private key, onto this server and try again:{vbCrLf}{vbCrLf}" &
                            $"Friendly Name: {cert.Certificate.FriendlyName}{vbCrLf}" &
                            $"Subject Name: {cert.Certificate.Subject}{vbCrLf}" &
                            $"Thumbprint: {cert.Certificate.Thumbprint}"
                    Else
                        unexistingKeyMessage = $"Unable to find the currently configured Authentication Server Certificate in the Certificate Store.{vbCrLf}{vbCrLf}" &
                            $"Install the following certificate, including its private key, onto this server and try again:{vbCrLf}{vbCrLf}" &
                            $"Friendly Name: {cert.Certificate.FriendlyName}{vbCrLf}" &
                            $"Subject Name: {cert.Certificate.Subject}{vbCrLf}" &
                            $"Thumbprint: {cert.Certificate.Thumbprint}"
                    End If
                    Log.AddText(unexistingKeyMessage, True, "LoadSymmetricKey")
                    Throw New System.Security.Cryptography.CryptographicUnexpectedOperationException(unexistingKeyMessage)
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Recognises four forms in order: an LDAP: path, a bare distinguished name starting CN=, a UPN
    ''' containing @, and Domain\Username or a plain name. Each call sets only the fields for the
    ''' form it detects, so other User fields keep any earlier values, which the closing log lines
    ''' show.
    ''' </summary>
    Public Overrides Sub LoadAccountDetails(ByVal user As User, ByVal accountName As String)
        Log.AddHeader1("LoadAccountDetails")
        Log.AddText($"Received Values           user exists: {user IsNot Nothing}", True, "LoadAccountDetails")
        Log.AddText($"                          accountName: {accountName}", True, "LoadAccountDetails")

        If UCase(Left(accountName, 5)) = "LDAP:" Then
            Log.AddText("DirectPath found", True, "LoadAccountDetails")
            ' A path that already names a server is kept unchanged; otherwise the domain is read
            ' from the path, a domain controller is looked up for it, and that server is inserted
            ' into the path.
            If LDAPpathContainsDNS(accountName) Then
                Log.AddText("DirectPath contains DNS: True", True, "LoadAccountDetails")
                user.DirectPath = accountName
            Else
                Log.AddText("DirectPath contains DNS: False", True, "LoadAccountDetails")

                Dim userDomainName As String = GetDNSdomainFromLDAPpath(accountName)
                Log.AddText($"userDomainName: {userDomainName}", True, "LoadAccountDetails")
                Dim userDomainControllerName As String = _domainControllerManager.GetDCname(userDomainName)
                Log.AddText($"userDomainControllerName: {userDomainControllerName}", True, "LoadAccountDetails")
                user.DirectPath = AddServerDNStoLDAPpath(userDomainControllerName, accountName)

            End If
        ElseIf UCase(Left(accountName, 3)) = "CN=" Then
            Log.AddText("DistinguishedName found", True, "LoadAccountDetails")

            Dim userDomainName As String = GetDNSdomainFromLDAPpath(accountName)
            Log.AddText($"userDomainName: {userDomainName}", True, "LoadAccountDetails")
            Dim userDomainControllerName As String = _domainControllerManager.GetDCname(userDomainName)
            Log.AddText($"userDomainControllerName: {userDomainControllerName}", True, "LoadAccountDetails")
            user.DirectPath = AddServerDNStoLDAPpath(userDomainControllerName, accountName)

        Else
            If accountName.Contains("/") Then
                Log.AddText("Misformatted accountname detected. Replacing malformed / with \\ correct format.", True, "LoadAccountDetails")
                accountName = accountName.Replace("/", "\")
                Log.AddText($"Post reformatted queryString: {accountName}", True, "LoadAccountDetails")
            End If
            If accountName.Contains("\") AndAlso accountName.Contains("@") Then
                Log.AddText("Misformatted accountname detected. Stripping accountname to standard UPN format.", True, "LoadAccountDetails")
                accountName = accountName.Split("\"c)(1)
                Log.AddText($"Post UPN reformat queryString: {accountName}", True, "LoadAccountDetails")
            End If
            ' The @ test comes before the backslash test, so any remaining value containing @ is
            ' treated as a UPN.
            If accountName.Contains("@") Then
                Log.AddText("UPN found", True, "LoadAccountDetails")
                user.UPN = accountName
            ElseIf accountName.Contains("\") Then
                Log.AddText("Domain\Username found", True, "LoadAccountDetails")
                user.AccountName = accountName.Split("\"c)(1)
                user.Realm = accountName.Split("\"c)(0)
                user.DomainDns = Singleton.Instance().GetDomainControllerManager().GetDnsDomainNameFromNetBios(user.Realm)
            Else
                Log.AddText("Using accountName only", True, "LoadAccountDetails")

                user.AccountName = accountName
                ' With no domain part the Realm is empty, and that empty string is still passed to
                ' the NetBIOS-to-DNS lookup, so DomainDns depends on how the manager handles an
                ' empty name.
                user.Realm = String.Empty
                user.DomainDns = Singleton.Instance().GetDomainControllerManager().GetDnsDomainNameFromNetBios(user.Realm)
            End If
        End If

        Log.AddText($"DirectPath: {user.DirectPath}", True, "LoadAccountDetails")
        Log.AddText($"UPN: {user.UPN}", True, "LoadAccountDetails")
        Log.AddText($"AccountName: {user.AccountName}", True, "LoadAccountDetails")
        Log.AddText($"Domain: {user.Realm}", True, "LoadAccountDetails")
        Log.AddText($"DomainDns: {user.DomainDns}", True, "LoadAccountDetails")

    End Sub

#Region "Public Methods : Directory : Test"

    ''' <summary>
    ''' Returns False rather than throwing on every failure path, writing a distinct event ID for
    ''' each: 3826 when the domain list is Nothing, 3827 when it is empty, 3828 for any exception,
    ''' and 1809 on success.
    ''' </summary>
    Public Overrides Function TestDirectoryConnection() As Boolean

        Log.AddHeader1("TestDirectoryConnection")
        Try

            Dim domains As List(Of String) = _domainControllerManager.DomainDnsNames

            If domains Is Nothing Then
                Log.AddText("Domains Is Nothing", True, "TestDirectoryConnection")
                EventLog.WriteEntry(EventLogs.FenrirexAD, "Directory connection test to Active Directory failed: The Active Directory forest could not be contacted.", EventLogEntryType.Error, 3826)
                Log.AddText("Return False", True, "TestDirectoryConnection")
                Return False
            End If

            Log.AddText($"Domains Count: {domains.Count}", True, "TestDirectoryConnection")

            If domains.Count = 0 Then
                EventLog.WriteEntry(EventLogs.FenrirexAD, "Directory connection test to Active Directory failed: No Active Directory domains were be found in the forest.", EventLogEntryType.Error, 3827)
                Log.AddText("Return False", True, "TestDirectoryConnection")
                Return False
            End If

            EventLog.WriteEntry(EventLogs.FenrirexAD, $"Directory connection test to Active Directory completed successfully: {domains.Count} domains found.", EventLogEntryType.Information, 1809)
            Log.AddText("Return True", True, "TestDirectoryConnection")
            Return True
        Catch ex As Exception
            Log.AddText($"Exception: {ex}", True, "TestDirectoryConnection")
            EventLog.WriteEntry(EventLogs.FenrirexAD, $"Directory connection test to Active Directory failed: {ex.Message}", EventLogEntryType.Error, 3828)
            Log.AddText("Return False", True, "TestDirectoryConnection")
            Return False
        End Try
    End Function

#End Region

#Region "Public Methods : Permissions"

    ''' <summary>
    ''' Makes at most two attempts. A COMException on the first attempt triggers a manager reset and
    ''' one retry. Any other exception on the first attempt, or any exception at all on the retry,
    ''' is wrapped in an ActiveDirectoryOperationException, with the retry's message noting the two
    ''' attempts. When the first attempt succeeds its result is returned directly.
    ''' </summary>
    Public Overrides Function IsDirectoryAdmin(ByVal TestDomain As String, ByVal outputLog As StringBuilder) As Boolean
        Log.AddHeader1("IsDirectoryAdmin")
        Log.AddText($"Received Values            TestDomain: {TestDomain}", True, "IsDirectoryAdmin")
        Log.AddText($"                           log exists: {outputLog IsNot Nothing}", True, "IsDirectoryAdmin")
        Dim response As Boolean
        Dim shouldRetry As Boolean

        Try
            Log.AddText($"Calling TestPrimaryDomainDirectoryAdminUnhandled", True, "IsDirectoryAdmin")
            response = TestDomainDirectoryAdminUnhandled(TestDomain, outputLog)
        Catch comex As Runtime.InteropServices.COMException
            ' probably a domain outage, force a retry
            Log.AddText($"Error: {comex}", True, "IsDirectoryAdmin")
            shouldRetry = True
        Catch ex As Exception
            Log.AddText($"Unable to check Admin rights in Active Directory: {ex}", True, "IsDirectoryAdmin")
            ' throw a well known error message so that consumers of this service don't have to know what the call stack looks like on their end:
            Log.AddText($"Throwing ActiveDirectoryOperationException", True, "IsDirectoryAdmin")
            Throw New ActiveDirectory.ActiveDirectoryOperationException($"Unable to check Admin rights in Active Directory: {ex.Message}", ex)
        End Try
        ' shouldRetry is True only when the first attempt raised a COMException; in that case
        ' response still holds its default False and is replaced by the retry's result.
        Log.AddText($"retry: {shouldRetry}", True, "IsDirectoryAdmin")
        ' on first attempt failure, assume the current server specified is offline and force the cache to reset to a new DC:
        If shouldRetry Then
            ' Reset to discover new Servers
            Log.AddText($"Calling ResetCurrentServerNames", True, "IsDirectoryAdmin")
            _domainControllerManager.Reset()
            Log.AddText("Current server names have been reset", True, "IsDirectoryAdmin")
            Try
                'Call the unhandled version, grab the error message if it occurs, shove it in the outputlog, then rethrow the exception:
                Log.AddText($"Calling TestPrimaryDomainDirectoryAdminUnhandled attempt #2", True, "IsDirectoryAdmin")
                response = TestDomainDirectoryAdminUnhandled(TestDomain, outputLog)
            Catch ex As Exception
                Log.AddText($"Error: {ex}", True, "IsDirectoryAdmin")
                ' This is the one exception that will throw uncaught, because we tried again and gave it a fair shake, time to bail out:
                Throw New ActiveDirectory.ActiveDirectoryOperationException($"Unable to check Admin rights in Active Directory after two attempts: {ex.Message}", ex)
            End Try
        End If
        Log.AddText($"Return: {response}", True, "IsDirectoryAdmin")
        Return response
    End Function
#End Region

End Class
