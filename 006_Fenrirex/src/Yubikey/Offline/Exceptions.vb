Namespace Yubikey.Offline
''' <summary>
''' Derives from the storage exception, so a handler for YubiKeyStorageException or YubiKeyException
''' also catches it.
''' </summary>
Public Class YubiKeyStorageExceptionPublicIDNotFound
    Inherits YubiKeyStorageException

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class YubiKeyWrongOTPLengthException
    Inherits YubiKeyException

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class YubiKeyInvalidOTPCharacterException
    Inherits YubiKeyException

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class YubiKeyCRCException
    Inherits YubiKeyException

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class YubiKeyDeserialiseException
    Inherits YubiKeyException

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class YubiKeyReplayException
    Inherits YubiKeyException

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class YubiKeyInvalidPrivateID
    Inherits YubiKeyException

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

''' <summary>
''' Intermediate base: catching this type covers storage failures, including a missing public ID.
''' </summary>
Public Class YubiKeyStorageException
    Inherits YubiKeyException

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

''' <summary>
''' Root of the authenticator hierarchy; every class above inherits from it, directly or through
''' YubiKeyStorageException.
''' </summary>
Public Class YubiKeyException
    Inherits System.ApplicationException

    Public Sub New(ByVal message As String)
        ' Prepending here gives every subclass's Message the same start, e.g. "bad length" becomes
        ' "YubiKey authenticator exception: bad length".
        MyBase.New("YubiKey authenticator exception: " & message)
    End Sub
End Class


''' <summary>
''' Derives from System.Exception rather than YubiKeyException, so YubiKeyException handlers miss it
''' and its message gets no prefix.
''' </summary>
Public Class ModHexEncodingException
    Inherits System.Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

''' <summary>
''' Handlers for ModHexEncodingException also catch this.
''' </summary>
Public Class DvorakEncodingException
    Inherits ModHexEncodingException

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
End Namespace
