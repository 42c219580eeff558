''' <summary>
''' Holds string values for a message id, a domain, three parameters named ParamP, ParamG and
''' ParamK, and a base URL, with no logic of its own.
''' </summary>
Public Class PairKeyParameters
    Public Property MessageId As String
    Public Property Domain As String
    Public Property ParamP As String
    Public Property ParamG As String
    Public Property ParamK As String
    Public Property BaseUrl As String
End Class
