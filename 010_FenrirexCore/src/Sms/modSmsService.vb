' Defines plain data classes for an SMS send result, a top-level status with an optional nested
' detail record, plus an enum of numeric return codes; each ToString builds a multi-line text
' dump, one field per line.
Imports System.Net.Http
Imports System.Text
Imports System.Web.Script.Serialization

Namespace SMS
#Region " Public Classes "

    Public Class UnifonicResponse
        Public Property success As Boolean
        Public Property message As String
        Public Property errorCode As String
        Public Property data As UnifonicData

        Public Overrides Function ToString() As String
            Dim Str As New StringBuilder

            Str.AppendLine("success: " & success)
            Str.AppendLine("message: " & message)
            Str.AppendLine("errorCode: " & errorCode)
            ' When data is Nothing a placeholder line is written instead, since calling
            ' data.ToString would throw a NullReferenceException.
            If data Is Nothing Then
                Str.AppendLine("Data: Nothing")
            Else
                Str.AppendLine(data.ToString)
            End If

            Return Str.ToString
        End Function
    End Class

    Public Class UnifonicData
        Public Property MessageID As String
        Public Property Status As String
        Public Property NumberOfUnits As String
        Public Property Cost As String
        ''' <summary>
        ''' Balance is the only numeric field and is a non-nullable Decimal, so it prints 0 when
        ''' never set; the rest are strings and are not parsed here.
        ''' </summary>
        Public Property Balance As Decimal
        Public Property Recipient As String
        Public Property DateCreated As String

        Public Overrides Function ToString() As String
            Dim Str As New StringBuilder

            Str.AppendLine("MessageID: " & MessageID)
            Str.AppendLine("Status: " & Status)
            Str.AppendLine("NumberOfUnits: " & NumberOfUnits)
            Str.AppendLine("Cost: " & Cost)
            Str.AppendLine("Balance: " & Balance.ToString)
            Str.AppendLine("Recipient: " & Recipient)
            Str.AppendLine("DateCreated: " & DateCreated)

            Return Str.ToString
        End Function
    End Class

#End Region

End Namespace

#Region " Enums "
''' <summary>
''' Values are explicit and gapped, so casting an unlisted Integer such as 3 gives an unnamed value
''' rather than an error.
''' </summary>
Public Enum RadiusReturnCodes As Integer
    Succeeded = 0
    InvalidAccount = 1
    InvalidPIN = 2
    AccountExpired = 5
    AccountBlocked = 7
    ServiceNotAvailable = 8
    NumberofRetriesExceeded = 10
    AccessChallenge = 11
    RequireMIPChange = 13
    DatabaseRelatedError = 95
    AccountRelatedErrors = 111
    ' The older desktop agent's names (022, 023), codes of their own.
    MultipleSessionsNotAllowed = 112
    UnknownError = 97
    Unknown = 98
End Enum

#End Region
