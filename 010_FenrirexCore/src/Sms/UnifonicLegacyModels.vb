' Holds the result of an SMS send call as plain serializable objects: a response with a success
' flag, a message, an error code and an optional nested data record, plus an error-only variant
' that has no data. Each class overrides ToString to build a multi-line dump with a StringBuilder,
' writing one "Name: value" line per property, and the response hands its data block to the nested
' record's ToString.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Text

Namespace Sms

    <Serializable()> _
    Public Class UnifonicLegacyData
        ''' <summary>
        ''' All values are text except NumberOfUnits, which stays 0 when unset. String.Format turns
        ''' a Nothing argument into an empty string, so an unset Cost prints as "Cost: ".
        ''' </summary>
        Public Property MessageID As String
        Public Property Status As String
        Public Property NumberOfUnits As Long
        Public Property Cost As String
        Public Property Balance As String
        Public Property Recipient As String
        Public Property TimeCreated As String
        Public Property CurrencyCode As String

        Public Overrides Function ToString() As String
            Dim sb As New StringBuilder()
            sb.AppendLine(String.Format("MessageID: {0}", MessageID))
            sb.AppendLine(String.Format("Status: {0}", Status))
            sb.AppendLine(String.Format("NumberOfUnits: {0}", NumberOfUnits))
            sb.AppendLine(String.Format("Cost: {0}", Cost))
            sb.AppendLine(String.Format("Balance: {0}", Balance))
            sb.AppendLine(String.Format("Recipient: {0}", Recipient))
            sb.AppendLine(String.Format("TimeCreated: {0}", TimeCreated))
            sb.AppendLine(String.Format("CurrencyCode: {0}", CurrencyCode))
            Return sb.ToString()
        End Function

    End Class

    <Serializable()> _
    Public Class UnifonicLegacyResponse
        Public Property success As Boolean
        Public Property message As String
        Public Property errorCode As String
        Public Property data As UnifonicLegacyData

        Public Overrides Function ToString() As String
            Dim sb As New StringBuilder()
            sb.AppendLine(String.Format("success: {0}", success))
            sb.AppendLine(String.Format("message: {0}", message))
            sb.AppendLine(String.Format("errorCode: {0}", errorCode))
            ' The nested lines are written without a "data:" prefix. Because that text already
            ' ends in a newline, AppendLine leaves one blank line at the end of the dump.
            If data Is Nothing Then
                sb.AppendLine("data: Nothing")
            Else
                sb.AppendLine(data.ToString())
            End If
            Return sb.ToString()
        End Function
    End Class

    <Serializable()> _
    Public Class UnifonicLegacyResponseError
        Public Property success As Boolean
        Public Property message As String
        Public Property errorCode As String

        Public Overrides Function ToString() As String
            Dim sb As New StringBuilder()
            sb.AppendLine(String.Format("success: {0}", success))
            sb.AppendLine(String.Format("message: {0}", message))
            sb.AppendLine(String.Format("errorCode: {0}", errorCode))
            Return sb.ToString()
        End Function
    End Class

End Namespace
