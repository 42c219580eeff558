' Holds the three values GenerateSetupCode produces to enroll an authenticator: the account label,
' the Base32 key for typing in by hand, and the otpauth URL to show as a QR code. The setters are
' private, so values come only through the constructor.
Namespace Oath

Public Class SetupCode
    Private _account As String
    Private _manualEntryKey As String
    Private _qrCodeSetupImageUrl As String

    Public Property Account As String
        Get
            Return _account
        End Get
        Private Set(value As String)
            _account = value
        End Set
    End Property

    Public Property ManualEntryKey As String
        Get
            Return _manualEntryKey
        End Get
        Private Set(value As String)
            _manualEntryKey = value
        End Set
    End Property

    Public Property QrCodeSetupImageUrl As String
        Get
            Return _qrCodeSetupImageUrl
        End Get
        Private Set(value As String)
            _qrCodeSetupImageUrl = value
        End Set
    End Property

    ''' <summary>
    ''' Leaves all three properties as Nothing.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal account As String, ByVal manualEntryKey As String, ByVal qrCodeSetupImageUrl As String)
        _account = account
        _manualEntryKey = manualEntryKey
        _qrCodeSetupImageUrl = qrCodeSetupImageUrl
    End Sub

    ''' <summary>
    ''' Returns Base32 text of 32 random bytes from SymmetricCrypto.GetRandomBytes. The string
    ''' overloads in Engine decode such text when secretIsBase32 is True.
    ''' </summary>
    Public Shared Function CreateNewSecret() As String
        Return Base32.ToBase32String(SymmetricCrypto.GetRandomBytes(32), True, False)
    End Function
End Class
End Namespace
