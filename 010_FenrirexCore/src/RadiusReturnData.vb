' Carries the outcome of a RADIUS authentication. System.Text.Json skips public fields by default,
' so JsonInclude is what puts each of these fields into the JSON.
Imports System.Text.Json.Serialization
Public Structure RadiusReturnData
    <JsonInclude>
    Public RadiusReturnCode As RadiusRfcCodes
    <JsonInclude>
    Public PasswordExpirationDate As String
    <JsonInclude>
    Public AdPassword As String
    <JsonInclude>
    Public MustChangeAtNextLogon As Boolean
End Structure
