' Models an SMS send response whose data record adds a correlation ID and holds Cost and Balance
' as Decimal rather than text. It keeps the same success, message and errorCode fields and the
' Serializable attribute. Each ToString builds one "Name: value" line per property, and the
' response delegates its data block to the nested record.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Text

Namespace Sms

    <Serializable()> _
    Public Class UnifonicNextGenData
        Public Property MessageID As String
        Public Property CorrelationID As String
        Public Property Status As String
        Public Property NumberOfUnits As Long
        Public Property Cost As Decimal
        Public Property Balance As Decimal
        Public Property Recipient As String
        Public Property TimeCreated As String
        Public Property CurrencyCode As String

        Public Overrides Function ToString() As String
            Dim sb As New StringBuilder()
            sb.AppendLine(String.Format("MessageID: {0}", MessageID))
            sb.AppendLine(String.Format("CorrelationID: {0}", CorrelationID))
            sb.AppendLine(String.Format("Status: {0}", Status))
            sb.AppendLine(String.Format("NumberOfUnits: {0}", NumberOfUnits))
            ' String.Format formats Decimal values with the current culture and no explicit
            ' provider. A cost of 12.5 may therefore print as "12.5" or "12,5", depending on the
            ' thread's culture.
            sb.AppendLine(String.Format("Cost: {0}", Cost))
            sb.AppendLine(String.Format("Balance: {0}", Balance))
            sb.AppendLine(String.Format("Recipient: {0}", Recipient))
            sb.AppendLine(String.Format("TimeCreated: {0}", TimeCreated))
            sb.AppendLine(String.Format("CurrencyCode: {0}", CurrencyCode))
            Return sb.ToString()
        End Function
    End Class

    <Serializable()> _
    Public Class UnifonicNextGenResponse
        Public Property success As Boolean
        Public Property message As String
        Public Property errorCode As String
        Public Property data As UnifonicNextGenData

        Public Overrides Function ToString() As String
            Dim sb As New StringBuilder()
            sb.AppendLine(String.Format("success: {0}", success))
            sb.AppendLine(String.Format("message: {0}", message))
            sb.AppendLine(String.Format("errorCode: {0}", errorCode))
            ' A missing record prints "data: Nothing". Otherwise its lines follow directly, and
            ' since they already end in a newline, a blank line trails.
            If data Is Nothing Then
                sb.AppendLine("data: Nothing")
            Else
                sb.AppendLine(data.ToString())
            End If
            Return sb.ToString()
        End Function
    End Class

End Namespace
