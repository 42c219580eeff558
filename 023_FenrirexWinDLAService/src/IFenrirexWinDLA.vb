Imports System.ServiceModel
Imports System.Data.Common
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices
Imports System.Security.Permissions

<ServiceContract(Namespace:="http://FenrirexWinDLAClientService")> _
Public Interface IFenrirexWinDLA

    <OperationContract()> _
    Function GenerateGrid(ByVal accountName As String, ByVal DPISize As Integer) As Byte()

    <OperationContract()> _
    Function GeneratePhrase(ByVal accountName As String) As String

    <OperationContract()> _
    Function ValidateUser(ByVal accountName As String, ByVal PIN As String) As Integer

    <OperationContract()> _
    Function PINgridChangePattern(ByVal accountName As String, ByVal matrixSize As Integer, ByVal pattern As String) As Integer

    <OperationContract()> _
    Function GetUserPatternChangeGridSize(ByVal accountName As String) As Integer

    <OperationContract()> _
    Function GetMinimumPatternSize(ByVal accountName As String) As Integer

    <OperationContract()> _
    Function WorkstationOnLan() As Boolean

    <OperationContract()> _
    Function SendRealTimeToken(ByVal accountName As String) As Integer

    <OperationContract()> _
    Function GetMinimumPINPassPinCodeLength() As Integer

    <OperationContract()> _
    Function GetProvisionedProductPerUser(ByVal accountName As String) As Integer

    <OperationContract()> _
    Function DetermineChangeTechnology(ByVal accountName As String) As Integer

    <OperationContract()> _
    Function ServiceOperational() As Integer

    'Passwordless solution functions
    ''' <summary>
    ''' Validates a users login using AdPassword
    ''' </summary>
    ''' <param name="accountName"></param>
    ''' <param name="PIN"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <OperationContract()> _
    Function ValidateUserAdPasswordless(ByVal accountName As String, ByVal PIN As String) As String

    <OperationContract()> _
    Function DetermineDisplayFields(ByVal accountName As String) As Integer
    ''' <summary>
    ''' Saves the verified AdPassword to the local users long term vault.
    ''' </summary>
    ''' <param name="accountName"></param>
    ''' <param name="password"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <OperationContract()> _
    Function SaveVaultAdPassword(ByVal accountName As String, ByVal password As String) As Integer

    ''' <summary>
    ''' Values the current contents of the local users long term password vault.
    ''' </summary>
    ''' <param name="accountName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <OperationContract()> _
    Function AdPasswordExistsInVault(ByVal accountName As String) As Boolean

End Interface
