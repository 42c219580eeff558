' Exception type with no members of its own; each constructor passes its arguments unchanged to
' the matching Exception constructor.
Imports System.Web.Services



Public Class CustomWebServiceException
    Inherits Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As System.Exception)
        MyBase.New(message, innerException)
    End Sub

End Class
