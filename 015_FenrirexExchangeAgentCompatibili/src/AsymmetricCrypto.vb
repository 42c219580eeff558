' Wraps an X.509 certificate and its RSA key so that short strings can be encrypted and decrypted
' with RSA-OAEP (SHA-1) as Base64 text. Every loader first sets the certificate, then calls
' ProcessPrivateKey and then VerifyKeySize. ProcessPrivateKey picks the private key when it is
' usable and otherwise the public key. VerifyKeySize enforces a 2048-bit minimum and sets Loaded,
' which EncryptString, DecryptString and IsCertificateInValidChain require. The loaders that
' search the local machine store also set IsCertificateInStore. The instance owns both the
' certificate and the RSA object and disposes them together.
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Public Class AsymmetricCrypto
    Implements IDisposable

    ''' <summary>
    ''' Set only by ProcessPrivateKey, so it stays Nothing until a loader has run.
    ''' </summary>
    Private _RSA As RSACng
    Private _Certificate As X509Certificate2
    Private _Loaded As Boolean
    Private _HasPrivateKey As Boolean
    Private _IsCertificateInStore As Boolean
    Private Const MinRSAkeySize As Integer = 2048

    Public ReadOnly Property RSA As RSACng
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

    ''' <summary>
    ''' Replaces only the certificate; _RSA and Loaded keep their old values until ProcessPrivateKey
    ''' and VerifyKeySize run, as every loader does right after this call.
    ''' </summary>
    Public Sub SetCertificate(value As X509Certificate2)
        _Certificate = value
    End Sub

    Public Sub SetCertificateInStore(value As Boolean)
        _IsCertificateInStore = value
    End Sub

    ''' <summary>Locates and returns the thumbprints of the local machine certificates whose key usage allows digital signature and key encipherment.</summary>
    ''' <remarks>Thumbprints can be passed to the FromThumbprint procedure.</remarks>
    Public Shared Function GetLocalMachineCertificateThumbprints() As String()
        Dim result As New List(Of String)

        Using certificateStore As New X509Store(StoreName.My, StoreLocation.LocalMachine)
            certificateStore.Open(OpenFlags.OpenExistingOnly)
            ' validOnly is False, so certificates that fail validation, such as expired ones, are
            ' still listed.
            For Each c As X509Certificate2 In certificateStore.Certificates.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature Or X509KeyUsageFlags.KeyEncipherment, False)
                result.Add(c.Thumbprint)
            Next
        End Using

        Return result.ToArray
    End Function

    ''' <summary>Loads the certificate with the specified thumbprint from the local machine certificate store.</summary>
    ''' <remarks>Use GetLocalMachineCertificateThumbprints to get a list of valid thumbprints for the end user.</remarks>
    Public Sub FromThumbprint(thumbprint As String)
        _IsCertificateInStore = False
        ' Normalizes copied input, so "ab cd 12" becomes "ABCD12" before the exact-match search.
        thumbprint = thumbprint.ToUpper.Replace(" ", "")

        Dim certs As X509Certificate2Collection
        ' The StoreLocation-only constructor opens the Personal (My) store; OpenExistingOnly makes
        ' Open fail rather than create a missing store.
        Using certificateStore As New X509Store(StoreLocation.LocalMachine)
            certificateStore.Open(OpenFlags.OpenExistingOnly)
            certs = certificateStore.Certificates.Find(X509FindType.FindByThumbprint, thumbprint, False)
        End Using

        ' Only exactly one match is accepted; zero or duplicate matches throw, leaving
        ' _IsCertificateInStore False and the previous certificate and key in place.
        Select Case certs.Count
            Case 0 : Throw New IndexOutOfRangeException($"No certificates with the thumbprint ({thumbprint}) were found.")
            Case 1 : _Certificate = certs(0) : _IsCertificateInStore = True
            Case Else : Throw New IndexOutOfRangeException($"Multiple certificates with the same thumbprint ({thumbprint}) were found.")
        End Select
        ProcessPrivateKey()
        VerifyKeySize()
    End Sub

    Public Sub FromFriendlyName(friendlyName As String)
        _IsCertificateInStore = False
        Using certificateStore As New X509Store(StoreLocation.LocalMachine)
            certificateStore.Open(OpenFlags.OpenExistingOnly)
            For Each cert In certificateStore.Certificates
                ' The comparison ignores case, and the first matching certificate in store order
                ' wins.
                If cert.FriendlyName.ToUpper = friendlyName.ToUpper Then
                    _Certificate = cert
                    _IsCertificateInStore = True
                    Exit For
                End If
            Next
        End Using

        If Not _IsCertificateInStore Then
            Throw New IndexOutOfRangeException($"No certificate with the friendly name ({friendlyName}) was found.")
        End If

        ProcessPrivateKey()
        VerifyKeySize()
    End Sub

    Public Sub FromFile(path As String)
        Dim cert As New X509Certificate2(path)
        SetCertificate(cert)
        ProcessPrivateKey()
        VerifyKeySize()
    End Sub

    Public Sub FromX509Cert(x509 As X509Certificate2)
        SetCertificate(x509)
        ProcessPrivateKey()
        VerifyKeySize()
    End Sub

    Public Shared Function GetCertFromBase64(base64Cert As String) As X509Certificate2
        If String.IsNullOrEmpty(base64Cert) Then Throw New ArgumentException("No certificate information was provided.", "base64Cert")
        ' Throws FormatException when the text is not valid Base64.
        Dim byteCert As Byte() = Convert.FromBase64String(base64Cert)
        Return New X509Certificate2(byteCert)
    End Function

    Public Sub FromBase64Cert(base64Cert As String)
        SetCertificate(GetCertFromBase64(base64Cert))
        ProcessPrivateKey()
        VerifyKeySize()
    End Sub

    ''' <summary>
    ''' Selects the first store certificate whose built chain contains the supplied certificate,
    ''' comparing by thumbprint.
    ''' </summary>
    Public Sub FromBase64RootCertChain(base64root As String)
        Dim byteCert As Byte() = Convert.FromBase64String(base64root)
        Dim certs As X509Certificate2Collection
        _IsCertificateInStore = False
        Dim cert As New X509Certificate2(byteCert)
        Using certStore As New X509Store(StoreLocation.LocalMachine)
            certStore.Open(OpenFlags.OpenExistingOnly)
            certs = certStore.Certificates
            Using certChain As New X509Chain(True)
                For Each c As X509Certificate2 In certs
                    ' The same chain object is rebuilt for each store certificate; the Build
                    ' result is not checked, so the elements it yields are compared either way.
                    certChain.Build(c)
                    For Each cci In certChain.ChainElements
                        If cci.Certificate.Thumbprint = cert.Thumbprint Then
                            _Certificate = c
                            _IsCertificateInStore = True
                            ' This leaves only the inner loop; the check after the loop ends the
                            ' outer one.
                            Exit For
                        End If
                    Next
                    If _IsCertificateInStore Then Exit For
                Next
            End Using
        End Using

        If Not _IsCertificateInStore Then Throw New ApplicationException("No certificate was found in the store which was issued by the specified root certificate.")

        ProcessPrivateKey()
        VerifyKeySize()
    End Sub

    Public Function GetBase64Cert() As String
        If IsNothing(Certificate) Then Throw New ApplicationException("No certificate exists to export from.")
        Dim base64Cert As String = Convert.ToBase64String(Certificate.Export(X509ContentType.SerializedCert))
        Return base64Cert
    End Function

    ''' <summary>
    ''' Returns True when the chain builds and the root's thumbprint appears anywhere in it. Revocation
    ''' is checked online, so building the chain may need network access.
    ''' </summary>
    Public Function IsCertificateInValidChain(rootCertBase64 As String) As Boolean
        If Not Loaded Then Throw New IndexOutOfRangeException("No certificate has been loaded.")
        If IsNothing(Certificate) Then Throw New NullReferenceException("No certificate was found.")
        Dim byteCert As Byte() = Convert.FromBase64String(rootCertBase64)
        Dim cert As New X509Certificate2(byteCert)

        Using chain As New X509Chain(True)
            ' Online revocation checking can make Build slow or return False when revocation
            ' servers cannot be reached.
            chain.ChainPolicy.RevocationMode = X509RevocationMode.Online
            If Not chain.Build(Certificate) Then Return False
            For Each cc In chain.ChainElements
                If cc.Certificate.Thumbprint = cert.Thumbprint Then Return True
            Next
        End Using

        Return False
    End Function

    Public Sub ReloadCertificateFromStore()
        Try
            ' Any failure is swallowed. FromThumbprint clears _IsCertificateInStore before
            ' searching, so a failed reload leaves it False while the old certificate and key stay
            ' loaded.
            FromThumbprint(Certificate.Thumbprint)
        Catch ex As Exception
            ' Do nothing.
        End Try
    End Sub

    Public Function EncryptString(plainText As String) As String
        If String.IsNullOrEmpty(plainText) Then Return String.Empty
        If Not Loaded Then Throw New MethodAccessException("A certificate or key pair must be loaded prior to calling EncryptString.")

        ' This equals the OAEP-SHA1 capacity of key bytes minus 42: a 2048-bit key gives (2048 -
        ' 384) / 8 + 6 = 214, which is 256 - 2*20 - 2.
        Dim limit As Integer = CInt((_RSA.KeySize - 384) / 8 + 6)
        ' The character count is checked first as a quick bound; the byte check is still needed
        ' because UTF-8 uses up to four bytes per character.
        If plainText.Length > limit Then Throw New ArgumentException($"The provided string is too long. Maximum length is {limit} characters.")
        Dim bytesPlainText As Byte() = Text.Encoding.UTF8.GetBytes(plainText)
        If bytesPlainText.Length > limit Then Throw New ArgumentException($"The converted byte array is too long. Maximum length is {limit} bytes.")

        ' OAEP padding is randomized, so encrypting the same text twice gives different
        ' ciphertexts.
        Return Convert.ToBase64String(_RSA.Encrypt(bytesPlainText, RSAEncryptionPadding.OaepSHA1))
    End Function

    Public Function DecryptString(cypherText As String) As String
        If String.IsNullOrEmpty(cypherText) Then Return String.Empty
        If Not Loaded Then Throw New MethodAccessException("A certificate or key pair must be loaded prior to calling DecryptString.")

        Dim bytesCypherText As Byte() = Convert.FromBase64String(cypherText)
        ' Decryption needs the private key; when only the public key was loaded, the RSA call
        ' throws.
        Dim bytesPlainText As Byte() = _RSA.Decrypt(bytesCypherText, RSAEncryptionPadding.OaepSHA1)

        Return Text.Encoding.UTF8.GetString(bytesPlainText)
    End Function

    Public Sub ProcessPrivateKey()
        Dim rsa As AsymmetricAlgorithm
        If Certificate.HasPrivateKey Then
            Try
                rsa = Certificate.GetRSAPrivateKey()
                _RSA = DirectCast(rsa, RSACng)
            Catch ex As Exception
                ' The fallback is taken when the private key cannot be read or is not an RSACng
                ' instance.
                GoTo attemptPublicKey
            End Try
            Return
        End If

attemptPublicKey:
        rsa = Certificate.GetRSAPublicKey
        ' The cast sits outside the Try, so a public key that is not RSACng raises
        ' InvalidCastException to the caller.
        _RSA = DirectCast(rsa, RSACng)
    End Sub

    Public Sub VerifyKeySize()
        ' Loaded is cleared first. Loaded and HasPrivateKey are set only after the size check passes.
        _Loaded = False
        ' When this throws, Loaded stays False and HasPrivateKey keeps its previous value.
        If _RSA.KeySize < MinRSAkeySize Then Throw New CryptographicException($"The RSA Key size is {_RSA.KeySize} however at least {MinRSAkeySize} is required.")
        ' This mirrors the certificate's flag, even when ProcessPrivateKey fell back to the public
        ' key.
        _HasPrivateKey = Certificate.HasPrivateKey
        _Loaded = RSA.KeySize > 0
    End Sub

#Region "IDisposable Support"
    Private _disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Resources are released only on the first call; later calls do nothing.
        If Not _disposedValue Then
            If disposing Then
                If Not IsNothing(RSA) Then
                    RSA.Dispose()
                End If
                If Not IsNothing(Certificate) Then
                    Certificate.Dispose()
                End If
            End If

        End If
        _disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

#End Region
End Class
