Option Strict On
Option Explicit On
Option Infer Off

Imports System.Text

Namespace Sms

    ''' <summary>
    ''' Holds one SMS response's status code, description, message ID and rejected numbers, and
    ''' renders them as four labelled lines, one per property.
    ''' </summary>
    <Serializable()> _
Public Class YamamahResponse
        Public Property Status As Integer
        Public Property StatusDescription As String
        Public Property MessageID As String
        ''' <summary>
        ''' May be Nothing; ToString prints that the same way as an empty array.
        ''' </summary>
        Public Property InvalidMSISDN As String()

        ''' <summary>
        ''' AppendLine ends every line with Environment.NewLine, so the result carries a trailing
        ''' line break.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim sb As New StringBuilder()
            ' An unset Status prints as "Status: 0", and unset strings leave nothing after their
            ' label.
            sb.AppendLine(String.Format("Status: {0}", Status))
            sb.AppendLine(String.Format("StatusDescription: {0}", StatusDescription))
            sb.AppendLine(String.Format("MessageID: {0}", MessageID))
            ' Nothing and an empty array both print "InvalidMSISDN: " with nothing after it; {"a",
            ' "b"} prints "a, b".
            sb.AppendLine(String.Format("InvalidMSISDN: {0}", If(InvalidMSISDN Is Nothing, "", String.Join(", ", InvalidMSISDN))))
            Return sb.ToString()
        End Function
    End Class

End Namespace
