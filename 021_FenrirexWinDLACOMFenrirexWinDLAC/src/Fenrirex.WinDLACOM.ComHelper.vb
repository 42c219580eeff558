Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices

''' <summary>
''' Declares the dual COM interface that WinDLACOM implements, so both late-bound script callers and
''' early-bound COM clients can reach it. Every member returns an Integer, a String or a Byte array.
''' The Boolean answers from the underlying service reach COM callers as 0 or 1.
''' </summary>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
<Guid("A0C492BB-851A-4660-9CE8-297C58DF9473")>
Public Interface IFenrirexWinDLACOM

    Function ValidateUser(ByVal accountName As String, ByVal PIN As String) As Integer

    Function GenerateGrid(ByVal accountName As String, ByVal DPI As Integer) As Byte()

    Function GeneratePhrase(ByVal accountName As String) As String

    Function PINgridChangePattern(ByVal accountName As String, ByVal matrixSize As Integer, ByVal pattern As String) As Integer

    Function GetUserPatternChangeGridSize(ByVal accountName As String) As Integer

    Function GetMinimumPatternSize(ByVal accountName As String) As Integer

    Function WorkstationOnlan() As Integer

    Function SendRealTimeToken(ByVal accountName As String) As Integer

    Function GetMinimumPINPassPinCodeLength() As Integer

    Function GetProvisionedProductPerUser(ByVal accountName As String) As Integer

    Function DetermineChangeTechnology(ByVal accountName As String) As Integer

    Function ServiceOperational() As Integer

    ''' <summary>
    ''' Returns a String, unlike ValidateUser. When the service call fails, the implementation
    ''' returns the service-unavailable code as digits in that String.
    ''' </summary>
    Function ValidateUserAdPasswordless(ByVal accountName As String, ByVal PIN As String) As String

    Function DetermineDisplayFields(ByVal accountName As String) As Integer

    Function SaveVaultAdPassword(ByVal accountName As String, ByVal password As String) As Integer

    Function AdPasswordExistsInVault(ByVal accountName As String) As Integer

End Interface
