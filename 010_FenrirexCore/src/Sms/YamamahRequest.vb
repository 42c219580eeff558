' Carries the fields of an outgoing SMS request as a serializable property bag with no behaviour:
' username and password, tag name, recipient, message text, and two boolean flags.
Option Strict On
Option Explicit On
Option Infer Off

Namespace Sms

    <Serializable()> _
Public Class YamamahRequest
        Public Property Username As String
        Public Property Password As String
        Public Property Tagname As String
        Public Property RecepientNumber As String
        Public Property Message As String
        Public Property SendDateTime As Integer
        Public Property EnableDR As Boolean
        Public Property NotSendIfHaveInvaildMobileNumber As Boolean
    End Class

End Namespace
