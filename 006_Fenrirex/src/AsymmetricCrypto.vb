Imports System.Text
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Certificates used within this class need to be correctly chained to the CA root,
''' public certificates added to trusted people, and private certificates marked as
''' available to all users.
''' 
''' Thumbprint may full allocate chars 20 or hex characters 40
''' </summary>
Public Class AsymmetricCrypto
    Implements IDisposable

#Region "Fields"

    ''' <summary>
    ''' Set by ProcessPrivateKey from Certificate; it can hold only the public key even when the
    ''' certificate has a private key.
    ''' </summary>
    Private _RSA As System.Security.Cryptography.RSA
    Private _Certificate As X509Certificate2
    Private _Loaded As Boolean
    Private _HasPrivateKey As Boolean
    Private _IsCertificateInStore As Boolean
    ''' <summary>
    ''' Keys shorter than this many bits are rejected by VerifyKeySize after every load.
    ''' </summary>
    Private Const MinRSAkeySize As Integer = 2048

#End Region ' Fields

#Region "Properties"

    Public ReadOnly Property RSA As System.Security.Cryptography.RSA
        Get
            Return _RSA
        End Get
    End Property

    Public ReadOnly Property Certificate As X509Certificate2
        Get
            Return _Certificate
        End Get
    End Property

    Public ReadOnly Property Loaded As Boolean
        Get
            Return _Loaded
        End Get
    End Property

    Public ReadOnly Property HasPrivateKey As Boolean
        Get
            Return _HasPrivateKey
        End Get
    End Property

    Public ReadOnly Property IsCertificateInStore As Boolean
        Get
            Return _IsCertificateInStore
        End Get
    End Property

#End Region ' Properties

#Region "Constructor"

    Public Sub New()
    End Sub

#End Region ' Constructor

#Region "Public Methods"

    ''' <summary>
    ''' Provides a string array of the thumprints for the valid signing certificates from the trust store on the local machine.
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetLocalMachineCertificateThumbprints() As String()

        Dim certList As New List(Of String)

        Using x509s As New X509Store(StoreName.My, StoreLocation.LocalMachine)
            ' OpenExistingOnly throws if the store does not exist instead of creating it, and with
            ' no write flag the store is opened read-only.
            x509s.Open(OpenFlags.OpenExistingOnly)
            ' Only certificates whose key usage includes both signing and key encipherment are
            ' listed; validOnly False means expired or untrusted certificates are returned too.
            For Each x509 As X509Certificate2 In x509s.Certificates.Find(X509FindType.FindByKeyUsage, CInt(X509KeyUsageFlags.DigitalSignature Or X509KeyUsageFlags.KeyEncipherment), False)
                certList.Add(x509.Thumbprint)
            Next
        End Using

        Return certList.ToArray
    End Function

    ''' <summary>
    ''' Loads the single certificate in the local machine personal store with this thumbprint. Zero
    ''' or several matches throw, leaving Certificate unchanged and IsCertificateInStore False.
    ''' </summary>
    Public Sub FromThumbprint(ByVal thumbprint As String)

        'Set certificate flags
        _IsCertificateInStore = False

        'get the certificates that match the thumbprint
        Dim foundcertificates As X509Certificate2Collection
        ' Normalised to upper-case hex without spaces so lower-case or space-separated input
        ' matches the stored thumbprint.
        thumbprint = thumbprint.ToUpper.Replace(" ", "")
        Using x509s As New X509Store(StoreName.My, StoreLocation.LocalMachine)
            x509s.Open(OpenFlags.OpenExistingOnly)
            foundcertificates = x509s.Certificates.Find(X509FindType.FindByThumbprint, thumbprint, False)
        End Using

        'Make sure that there was a certficate found
        Select Case foundcertificates.Count
            Case 0
                Throw New IndexOutOfRangeException(String.Format("No certificates with the thumbprint ({0}) were found.", thumbprint))
            Case 1
                _Certificate = foundcertificates.Item(0)
                _IsCertificateInStore = True
            Case Else
                Throw New IndexOutOfRangeException(String.Format("Multiple certificates with the same thumbprint ({0}) were found.", thumbprint))
        End Select

        ProcessPrivateKey()
        VerifyKeySize()

    End Sub

    ''' <summary>
    ''' Case-insensitive match on FriendlyName, or on the subject's common name where the store keeps
    ''' no friendly names (Mono); the first match wins and further certificates with the same name
    ''' are ignored.
    ''' </summary>
    Public Sub FromFriendlyName(ByVal friendlyName As String)

        'Set certificate flags
        _IsCertificateInStore = False

        'Get the certificate that matches the friendly name
        Using x509s As New X509Store(StoreName.My, StoreLocation.LocalMachine)
            x509s.Open(OpenFlags.OpenExistingOnly)
            For Each x509 As X509Certificate2 In x509s.Certificates
                If x509.FriendlyName.ToUpper = friendlyName.ToUpper OrElse x509.GetNameInfo(X509NameType.SimpleName, False).ToUpper = friendlyName.ToUpper Then
                    _Certificate = x509
                    _IsCertificateInStore = True
                    Exit For
                End If
            Next
        End Using

        'Make sure that there was a certficate found
        If Not _IsCertificateInStore Then
            Throw New IndexOutOfRangeException(String.Format("No certificate with the friendly name ({0}) was found.", friendlyName))
        End If

        'Set the cert and key
        ProcessPrivateKey()
        VerifyKeySize()

    End Sub

    ''' <summary>
    ''' IsCertificateInStore keeps its previous value here; only the store loaders and
    ''' SetCertificateInStore change it.
    ''' </summary>
    Public Sub FromFile(ByVal path As String)

        'Load what we need from the file
        Dim x509 As New X509Certificate2(path)

        ' Set the certificate
        SetCertificate(x509)

        ' Set the key
        ProcessPrivateKey()

        ' Check size of key
        VerifyKeySize()

    End Sub

    ''' <summary>
    ''' The certificate passed in becomes owned by this object: Dispose disposes it.
    ''' </summary>
    Public Sub FromX509Cert(ByVal x509 As X509Certificate2)

        ' Set the certificate
        SetCertificate(x509)

        ' Set the key
        ProcessPrivateKey()

        ' Check size of key
        VerifyKeySize()

    End Sub

    ''' <summary>
    ''' Empty or Nothing throws ArgumentException; text that is not valid Base64 throws
    ''' FormatException from Convert.
    ''' </summary>
    Public Shared Function GetCertFromBase64(ByVal base64Cert As String) As X509Certificate2
        If String.IsNullOrEmpty(base64Cert) Then Throw New ArgumentException("No certificate information was provided.", NameOf(base64Cert))
        Dim cert As Byte() = Convert.FromBase64String(base64Cert)
        Return New X509Certificate2(cert)
    End Function

    Public Sub FromBase64Cert(ByVal base64Cert As String)
        SetCertificate(GetCertFromBase64(base64Cert))
        ProcessPrivateKey()
        VerifyKeySize()
    End Sub

    ''' <summary>
    ''' Picks the first certificate in the local machine personal store whose built chain contains a
    ''' certificate with the root's thumbprint. The Build result is not checked, so only the
    ''' presence of the root in the chain decides the match.
    ''' </summary>
    Public Sub FromBase64RootCertChain(ByVal base64root As String)

        Dim x509col As X509Certificate2Collection

        'decode the certificate
        Dim root As Byte() = Convert.FromBase64String(base64root)

        ' Set preliminary parameters
        _IsCertificateInStore = False
        Dim Test As New X509Certificate2(root)
        Dim location As StoreLocation = StoreLocation.LocalMachine
        Dim element As X509ChainElement

        ' Look for an appropriate Certificate
        Using x509s As New X509Store(StoreName.My, location)

            'Open the trust store
            x509s.Open(OpenFlags.OpenExistingOnly)

            'Get the certificates from the trust store
            x509col = x509s.Certificates

            'Loop through the certificates, checking if they are issued by our CA root
            Using chain As New X509Chain(True)
                For Each Certif As X509Certificate2 In x509col

                    ' Calculate the certificate chain 
                    chain.Build(Certif)

                    ' Compare each element in the chain to the master CA certificate
                    For Each element In chain.ChainElements
                        ' The first chain element is the certificate itself, so the root
                        ' certificate, if it is in the store, matches on its own.
                        If element.Certificate.Thumbprint = Test.Thumbprint Then
                            'If the CA root matches, then we know we have a valid lead certificate
                            _Certificate = Certif
                            _IsCertificateInStore = True
                            Exit For
                        End If
                    Next

                    ' Once found get ourt of the loop.
                    If _IsCertificateInStore Then Exit For
                Next

            End Using

        End Using

        'If nothing was found throw an error
        If Not _IsCertificateInStore Then Throw New ApplicationException("No certificate was found in the store which was issued by the specified root certificate.")

        'Set the key
        ProcessPrivateKey()
        VerifyKeySize()
    End Sub

    Public Function GetBase64Cert(ByVal contentType As X509ContentType) As String
        If Certificate Is Nothing Then Throw New ApplicationException("No certificate exists to export from.")

        Return Convert.ToBase64String(Certificate.Export(contentType))
    End Function

    ''' <summary>
    ''' True when the chain builds successfully and the root's thumbprint appears anywhere in it,
    ''' including at the certificate itself.
    ''' </summary>
    Public Function IsCertificateInValidChain(ByVal rootCertBase64 As String) As Boolean

        ' Verify object has been loaded with a certificate
        If Not (Loaded) Then Throw New IndexOutOfRangeException("No certificate has been loaded.")

        ' Verify certificate exists
        If Certificate Is Nothing Then Throw New NullReferenceException("No certificate was found.")

        'Retreive the root certificate
        Dim rootCert As Byte() = Convert.FromBase64String(rootCertBase64)
        Dim Test As New X509Certificate2(rootCert)

        'Compare the certificate chain elements to the root certificate.
        Using chain As New X509Chain(True)
            ' Revocation status is fetched online during Build, which can take network time; the
            ' answer below depends on the Build result and the chain elements.
            chain.ChainPolicy.RevocationMode = X509RevocationMode.Online
            If Not chain.Build(Certificate) Then Return False

            ' Compare each element in the chain to the master CA certificate
            For Each element In chain.ChainElements
                If element.Certificate.Thumbprint = Test.Thumbprint Then
                    ' Certificate is valid
                    Return True
                End If
            Next

            Return False
        End Using

    End Function

    ''' <summary>
    ''' Attempts to refresh the certificate reference from the store 
    ''' </summary>
    Public Sub ReloadCertificateFromStore()

        ' Errors are swallowed. If the lookup fails, Certificate and RSA keep their earlier values
        ' but IsCertificateInStore is already False; with no certificate loaded nothing changes.
        Try
            FromThumbprint(Certificate.Thumbprint)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' OAEP is randomised, so encrypting the same text twice gives different Base64 output; the
    ''' padding must match DecryptString.
    ''' </summary>
    Public Function EncryptString(ByVal plainText As String) As String

        ' Empty input returns empty without using RSA, matching DecryptString so the pair
        ' round-trips.
        If String.IsNullOrEmpty(plainText) Then Return String.Empty

        ' Make sure the RSA object exists
        If Not Loaded Then Throw New MethodAccessException("A certificate or key pair must be loaded prior to calling EncryptString.")

        ' Equals the OAEP-SHA1 limit of key bytes minus 42: a 2048-bit key gives 1664 / 8 + 6 =
        ' 214 bytes, a 4096-bit key 470.
        Dim maxLengthBytes As Integer = CInt((RSA.KeySize - 384) / 8 + 6)

        ' String must be no longer than the RSA key allows to be RSA encrypted. 1 Char = 1 Byte, but 1 Unicode char = 2-3 bytes
        If plainText.Length > maxLengthBytes Then Throw New ArgumentException(String.Format("The provided string is too long. Maximum length is {0} characters.", maxLengthBytes))

        ' Convert to byte array
        Dim paramBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(plainText)
        ' Checked again after encoding because one character can take up to 3 UTF-8 bytes; 214
        ' characters of é become 428 bytes.
        If paramBytes.Length > maxLengthBytes Then Throw New ArgumentException(String.Format("The converted byte array is too long. Maximum length is {0} bytes.", maxLengthBytes))

        ' Encrypt the data
        Return Convert.ToBase64String(RSA.Encrypt(paramBytes, RSAEncryptionPadding.OaepSHA1))

    End Function

    ''' <summary>
    ''' Expects Base64 of a ciphertext made by EncryptString with OAEP-SHA1 and the same key pair;
    ''' decrypting needs the private key, so a certificate loaded without one cannot decrypt.
    ''' </summary>
    Public Function DecryptString(ByVal cypherText As String) As String

        If String.IsNullOrEmpty(cypherText) Then Return String.Empty

        ' Make sure the RSA object exists
        If Not Loaded Then Throw New MethodAccessException("A certificate or key pair must be loaded prior to calling DecryptString.")

        ' Convert to Base64 string to byte array
        Dim cypherBytes As Byte() = Convert.FromBase64String(cypherText)

        'Decrypt bytes
        Dim plainTextBytes As Byte() = RSA.Decrypt(cypherBytes, RSAEncryptionPadding.OaepSHA1)

        'Convert to plain text
        Return System.Text.Encoding.UTF8.GetString(plainTextBytes)

    End Function

    ''' <summary>
    ''' Prefers the private key; any error getting it falls back to the public key, so HasPrivateKey
    ''' can be True while RSA can only encrypt.
    ''' </summary>
    Public Sub ProcessPrivateKey()
        If Certificate.HasPrivateKey Then
            Try
                _RSA = Certificate.GetRSAPrivateKey
                Return
            Catch ex As Exception
                ' Error loading private key - Keep processing to use public key.
            End Try
        End If

        _RSA = Certificate.GetRSAPublicKey
    End Sub

    ''' <summary>
    ''' Must run after ProcessPrivateKey: it reads RSA and is the only place that sets Loaded and
    ''' HasPrivateKey. A key under the minimum clears Loaded and throws before HasPrivateKey is updated.
    ''' </summary>
    Public Sub VerifyKeySize()
        ' checks the key meets the minimum acceptable strength
        If RSA.KeySize < MinRSAkeySize Then
            _Loaded = False
            Throw New CryptographicException(String.Format("The RSA Key size is {0} however at least {1} is required.", RSA.KeySize, MinRSAkeySize))
        End If
        _HasPrivateKey = Certificate.HasPrivateKey
        _Loaded = RSA.KeySize > 0
    End Sub

    ''' <summary>
    ''' Replaces only the reference; the previous certificate is not disposed, and RSA and Loaded
    ''' are not refreshed until ProcessPrivateKey and VerifyKeySize run.
    ''' </summary>
    Public Sub SetCertificate(ByVal value As X509Certificate2)
        _Certificate = value
    End Sub

    Public Sub SetCertificateInStore(ByVal value As Boolean)
        _IsCertificateInStore = value
    End Sub

#Region "IDisposable Support"

    Private _disposedValue As Boolean

    ''' <summary>
    ''' Disposes both the key and the certificate, including one handed in through FromX509Cert, so
    ''' callers must not use that certificate afterwards. There is no finalizer here.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._disposedValue Then
            If disposing Then
                If RSA IsNot Nothing Then
                    RSA.Dispose()
                End If
                If Certificate IsNot Nothing Then
                    Certificate.Dispose()
                End If
            End If
        End If
        Me._disposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub

#End Region ' IDisposable Support

#End Region ' Methods

End Class
