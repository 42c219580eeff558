' Holds simple result records for server calls. ServerResponse carries the HTTP status, the raw
' reply text and a success flag, and turns the reply into plain text or a logon return code.
' ServerTestResult records a probed server's name, version, path and target server.
Imports System.Net

Public Structure ServerResponse
    Public StatusCode As HttpStatusCode
    Public Result As String
    Public Success As Boolean

    Public Function ParseResult() As String

        If String.IsNullOrEmpty(Result) Then Return String.Empty

        Return ConvertFromXmlChildNode(Result)

    End Function

    Public Function ParseReturnCode() As LogonReturnCodes
        ' A failed call or an empty reply maps to ServiceNotAvailable; otherwise the unwrapped
        ' text is parsed case-insensitively, and text naming no member throws ArgumentException.
        If Not Success Then Return LogonReturnCodes.ServiceNotAvailable
        If String.IsNullOrEmpty(Result) Then Return LogonReturnCodes.ServiceNotAvailable


        Dim result_ As String = ConvertFromXmlChildNode(Result)
        Return CType([Enum].Parse(GetType(LogonReturnCodes), result_, True), LogonReturnCodes)

    End Function


    Public Overrides Function ToString() As String
        ' Long replies are cut for logging: a 300-character result shows its first 255 characters
        ' followed by " ...".
        Dim rslt As String = If(Result IsNot Nothing AndAlso Result.Length > 255, $"{Result.Substring(0, 255)} ...", Result)
        If IsNothing(rslt) Then rslt = "(Nothing)"

        Return $"Success: {Success}, StatusCode: {StatusCode}, Result: {rslt}"
    End Function
End Structure

Public Structure ServerTestResult
    Public Server As String
    Public Version As String
    Public Path As String
    Public TargetServer As String
    ''' <summary>
    ''' Path is left as Nothing here, unlike the other fields.
    ''' </summary>
    Public Shared EmptyResult As New ServerTestResult With {
        .Server = "",
        .Version = "",
        .TargetServer = ""
    }

    Public Overrides Function ToString() As String
        Return $"Server: {If(Server, "(Nothing)")}, Version: {If(Version, "(Nothing)")}"
    End Function
End Structure
