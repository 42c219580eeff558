' Finds which of a user's OATH devices produced a given seed, and defines two value types for
' remote server replies. ServerResponse holds an XML-RPC call's HTTP status, raw result text and
' success flag, and turns the result into text or a logon code. ServerTestResult holds what a
' server test reports.
Imports Fenrirex.Config
Imports System.Net

Partial Public Class Authenticate

#Region " Private Members "

#Region " Oath "

    ''' <summary>
    ''' Returns the first enabled OATH device, in list order, whose decoded remote seed equals
    ''' deviceSeedUsed, or Nothing if none match.
    ''' </summary>
    Private Function GetOathDeviceInfo(ByRef authUser As User, deviceSeedUsed() As Byte, Optional transactionData As String = "") As Device

        _log.AddHeader2("GetOathDeviceInfo")

        For Each device As Device In authUser.Devices
            If device.Enabled Then
                If device.DeviceType = DeviceTypes.Oath Then
                    Dim seedBytes() As Byte
                    seedBytes = Fenrirex.Oath.Engine.ConvertSecretToBytes(device.RemoteSeed, True)
                    ' When transaction data is given, the derived transaction seed is compared, so
                    ' a match on the plain seed alone is not enough.
                    If Not String.IsNullOrEmpty(transactionData) Then
                        seedBytes = AbstractEngine.GetTransactionSeed(seedBytes, transactionData)
                    End If
                    If IsArraySame(seedBytes, deviceSeedUsed) Then
                        ' Return this user's device info
                        Return device
                    End If
                End If
            End If
        Next

        ' No device was found
        _Log.AddText("Returning null", True, "GetOathDeviceInfo")
        Return Nothing

    End Function

#End Region

#End Region

End Class

''' <summary>
''' Differes from WF object, used for XMLRPC calls
''' </summary>
Public Structure ServerResponse
    Public StatusCode As HttpStatusCode
    Public Result As String
    Public Success As Boolean

    Public Function ParseResult() As String
        If String.IsNullOrEmpty(Result) Then Return String.Empty
        ' Find <string> node
        ParseResult = ConvertFromXmlChildNode(Result)
    End Function

    Public Function ParseReturnCode() As LogonReturnCodes

        ' A failed call or an empty result maps to ServiceNotAvailable without parsing.
        If Not Success Then Return LogonReturnCodes.ServiceNotAvailable
        If String.IsNullOrEmpty(Result) Then Return LogonReturnCodes.ServiceNotAvailable

        Dim res As String = ConvertFromXmlChildNode(Result)

        ' The case is ignored, and text that is neither a member name nor a number makes
        ' Enum.Parse throw.
        Return CType([Enum].Parse(GetType(LogonReturnCodes), res, True), LogonReturnCodes)

    End Function

    Public Overrides Function ToString() As String
        Dim res As String = Me.Result
        ' A 300-character result prints as its first 255 characters plus " ...".
        If res IsNot Nothing AndAlso res.Length > 255 Then
            res = String.Format("{0} ...", res.Substring(0, 255))
        End If
        If res Is Nothing Then res = "(Nothing)"
        Return String.Format("Success: {0}, StatusCode: {1}, Result: {2}", Me.Success, Me.StatusCode, res)
    End Function

End Structure

Public Structure ServerTestResult
    Public Server As String
    Public Version As String
    Public Path As String
    Public TargetServer As String

    Public Overrides Function ToString() As String
        Return String.Format("Server: {0}, Version: {1}", If(Me.Server, "(Nothing)"), If(Me.Version, "(Nothing)"))
    End Function

    Public Shared EmptyResult As ServerTestResult

    ''' <summary>
    ''' EmptyResult leaves Path as Nothing, while its other strings are empty.
    ''' </summary>
    Shared Sub New()
        EmptyResult = New ServerTestResult() With {.Server = "", .Version = "", .TargetServer = ""}
    End Sub

End Structure
