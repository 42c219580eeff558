' Checks an activation code against a pair of registration and directory identifiers, using an RSA
' public key embedded in the assembly. An Activation instance holds the two identifiers.
' VerifyActivationCode joins them, strips whitespace and passes the result to the shared
' VerifySignature. VerifySignature loads the key resource, takes a SHA-1 digest of the ASCII text
' and checks the Base64 code as an RSA signature over that digest. Failures along the way are
' wrapped in ApplicationException.
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Security.Cryptography
Imports System.Reflection


Namespace Licensing.Data
''' <summary>
''' Represents the raw activation object.
''' </summary>
Public Class Activation
    Public ReadOnly Property RegistrationId As String
    Public ReadOnly Property DirectoryId As String

    ''' <summary>
    ''' Both identifiers are required, and a null or empty value throws before anything is stored.
    ''' Because the properties are read-only, an instance never holds blank identifiers.
    ''' </summary>
    Public Sub New(ByVal registrationId As String, ByVal directoryId As String)
        If String.IsNullOrEmpty(registrationId) Then
            Throw New ArgumentNullException(registrationId)
        End If
        If String.IsNullOrEmpty(directoryId) Then
            Throw New ArgumentNullException(directoryId)
        End If

        Me.RegistrationId = registrationId
        Me.DirectoryId = directoryId
    End Sub

    Public Function VerifyActivationCode(ByVal activationCode As String) As Boolean
        If String.IsNullOrEmpty(activationCode) Then
            Throw New ArgumentNullException(activationCode)
        End If

        'ensure no whitespace sneaks in
        Dim concatString As String = RegistrationId & DirectoryId
        ' Whitespace is removed after joining, so "AB 12" and "C D" become "AB12CD". A code
        ' verifies only if its signature covers this exact whitespace-free string.
        concatString = Regex.Replace(concatString, "\s+", "")

        Return VerifySignature(activationCode, concatString)
    End Function

    Public Shared Function VerifySignature(ByVal signature As String, ByVal inputValues As String) As Boolean
        Dim xmlPublicKey As String
        Dim inputValuesArray As Byte()

        Try
            Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()

            ' The resource name is the assembly name plus ".LicencePublic.xml". A missing resource
            ' or a failed read falls into the catch below and is rethrown as ApplicationException.
            Using s As Stream = asm.GetManifestResourceStream(asm.GetName().Name & ".LicencePublic.xml")
                Using reader As New StreamReader(s)
                    xmlPublicKey = reader.ReadToEnd()
                End Using
            End Using

            Using sha1sp = New SHA1CryptoServiceProvider()
                ' ASCII encoding turns non-ASCII characters into '?'. VerifyData below hashes
                ' these digest bytes again with SHA-1, so the signature must cover the 20-byte
                ' digest rather than the raw text.
                inputValuesArray = sha1sp.ComputeHash(System.Text.Encoding.ASCII.GetBytes(inputValues))
            End Using
        Catch ex As Exception
            Throw New ApplicationException("Error loading the public activation key.", ex)
        End Try

        ' An empty signature skips RSA work entirely and falls through to return False rather than
        ' throwing.
        If signature.Length > 0 Then
            Using RSA = New RSACryptoServiceProvider()
                Using sha1Hash = SHA1.Create()

                    Try
                        'initialise the RSA object with our public key
                        RSA.FromXmlString(xmlPublicKey)
                    Catch ex As Exception
                        Throw New ApplicationException("Error in the RSA Crypto Service Provider.", ex)
                    End Try

                    Dim activationCodeArray() As Byte

                    Try
                        'convert the string to a byte array
                        activationCodeArray = Convert.FromBase64String(signature)
                    Catch ex As Exception
                        'cannot convert, then not valid
                        Throw New ApplicationException("Error reading a valid Activation Code.", ex)
                    End Try

                    Try
                        ' A well-formed code whose signature does not match returns False; only
                        ' exceptions raised inside VerifyData become ApplicationException.
                        Return RSA.VerifyData(inputValuesArray, CObj(sha1Hash), activationCodeArray)
                    Catch ex As Exception
                        Throw New ApplicationException("Error verifying the Activation Code.", ex)
                    End Try
                End Using
            End Using
        End If

        Return False
    End Function
End Class
End Namespace
