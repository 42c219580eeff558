Namespace Licensing.Data
''' <summary>
''' Represents the raw usage object.
''' </summary>
Public Class Usage
    ''' <summary>
    ''' Plain data holder: Quantity defaults to zero and RegistrationId to Nothing.
    ''' </summary>
    Public Property RegistrationId As String
    Public Property Quantity As Int32

    Public Sub New()
    End Sub
End Class
End Namespace
