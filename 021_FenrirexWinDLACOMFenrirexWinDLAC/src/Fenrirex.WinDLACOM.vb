Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices

''' <summary>
''' Forwards COM calls to an agent service over a WCF net.tcp channel on the loopback address and
''' hands each answer back. The constructor runs three steps in order: it builds a dated log from
''' registry settings, sets the calendar, then creates the channel. Every method then goes through
''' the single pipeProxy created there. Each method writes a header and the result to the log. When
''' the call throws, it logs the exception and returns a fixed fallback value rather than raising a
''' COM error. Boolean answers from the service are turned into 0 or 1 before they are returned.
''' </summary>
<ComSourceInterfaces(GetType(IFenrirexWinDLACOM))>
<ComVisible(True)>
<ClassInterface(ClassInterfaceType.None)>
<ProgId("Fenrirex.WinDLACOM")>
<Guid("C7A30AAA-DDBD-4A26-A882-2AD853F01610")>
Public Class WinDLACOM
    Implements IFenrirexWinDLACOM

    ''' <summary>
    ''' Created once in CreateChannel and shared by every method. It stays Nothing if channel
    ''' creation failed; each call then throws inside its Try, and the method returns its fallback
    ''' value.
    ''' </summary>
    Private pipeProxy As IFenrirexWinDLA
    ''' <summary>
    ''' Read only inside CreateChannel, where it produces pipeProxy.
    ''' </summary>
    Private pipeFactory As System.ServiceModel.ChannelFactory(Of Fenrirex.WinDLA.COM.FenrirexWinDLACOM.IFenrirexWinDLA)

    ''' <summary>
    ''' Assigned first in New, because SetGregorianCalendar, CreateChannel and every method write to
    ''' it.
    ''' </summary>
    Private log As Logfile

    Public Sub New()
        ' The yyyyMMdd format gives eight digits (year, month, day), so objects created on the
        ' same day share a log name. An instance that lives past midnight keeps writing under the
        ' day it was created.
        log = GetLogObject("WinDLACOM-" & Now.ToString("yyyyMMdd"))

        log.AddText("Calling SetGregorianCalendar", True)

        ' Runs before CreateChannel, so the calendar setting is in place before any service call
        ' is made.
        Calendar.SetGregorianCalendar(log)

        ' CreateChannel catches its own failures, so construction still succeeds for the COM
        ' client and later calls return their fallbacks.
        CreateChannel()
    End Sub

    ''' <summary>
    ''' Works in two guarded steps, binding first and then factory plus channel. A failure in either
    ''' step is logged, not thrown, and leaves pipeProxy as Nothing.
    ''' </summary>
    Private Sub CreateChannel()
        Dim proxyBinding As System.ServiceModel.NetTcpBinding

        Try
            log.AddHeader1("CreateChannel")
            log.AddText("Creating NetTcpBinding", True)
            'set up the binding and factory endpoint
            proxyBinding = New System.ServiceModel.NetTcpBinding
            log.AddText("NetTcpBinding created", True)
            ' TimeSpan(0, 23, 0) is hours, minutes, seconds, so receive and open each wait 23
            ' minutes.
            proxyBinding.ReceiveTimeout = New TimeSpan(0, 23, 0)
            ' Message size, buffer size, pool size and array quota all share 2181876 bytes. In
            ' Buffered mode MaxBufferSize has to equal MaxReceivedMessageSize, and the array quota
            ' bounds how large a Byte array, such as a GenerateGrid result, can be read.
            proxyBinding.MaxReceivedMessageSize = 2181876
            proxyBinding.MaxBufferSize = 2181876
            proxyBinding.MaxBufferPoolSize = 2181876
            proxyBinding.MaxConnections = 5
            proxyBinding.ReaderQuotas.MaxArrayLength = 2181876
            ' Transaction flow and Transport security have to agree with the service's own binding
            ' for calls over this channel to succeed.
            proxyBinding.TransactionFlow = True
            proxyBinding.TransferMode = System.ServiceModel.TransferMode.Buffered
            proxyBinding.Security.Mode = System.ServiceModel.SecurityMode.Transport
            proxyBinding.OpenTimeout = New TimeSpan(0, 23, 0)
            log.AddText("Binding properties set complete", True)
        Catch ex As Exception
            log.AddText("An unexpected error occurred creating Channel. " & ex.ToString, True)
            log.AddLineBlank()
            ' Without a binding there is nothing to build a factory from, so the factory step is
            ' skipped and both channel fields stay Nothing.
            Exit Sub
        End Try

        Try
            log.AddText("Creating ChannelFactory", True)
            pipeFactory = New System.ServiceModel.ChannelFactory(Of IFenrirexWinDLA)(
                proxyBinding, New System.ServiceModel.EndpointAddress("net.tcp://127.0.0.1/FenrirexWinDLA/AgentService")
            )
            log.AddText("Opening Pipe Factory", True)
            ' Creating the channel does not contact the service. A missing or unreachable service
            ' only shows up on the first operation call, where that method's Catch handles it.
            pipeProxy = pipeFactory.CreateChannel()
        Catch ex As Exception
            log.AddText("An unexpected error occurred creating Channel Factory. " & ex.ToString, True)
        End Try
        log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Shared, so New can call it before any instance state exists. Any exception while reading the
    ''' registry key or building the log falls through to the parameterless Logfile.
    ''' </summary>
    Private Shared Function GetLogObject(ByVal logFileName As String) As Logfile
        Dim logfile As Logfile

        Try
            Dim reg As New Registry("HKEY_LOCAL_MACHINE\SOFTWARE\Fenrirex\WinDLA")
            ' CBool maps any nonzero numeric value to True, so 1 or 2 both enable logging and 0
            ' disables it.
            Dim loggingEnabled As Boolean = CBool(reg.GetValue("LoggingEnabled", Microsoft.Win32.RegistryValueKind.DWord, Nothing))
            Dim loggingFolder As String = reg.GetValue("LoggingFolder", Microsoft.Win32.RegistryValueKind.String, Nothing).ToString

            logfile = New Logfile(logFileName, loggingFolder, loggingEnabled, False) With {
                .SafeLog = True
            }
        Catch ex As Exception
            ' Without the logging settings, a log that writes nothing.
            logfile = New Logfile
        End Try
        Return logfile
    End Function

    ''' <summary>
    ''' An empty array from the service becomes Nothing. COM callers therefore get the same result
    ''' for an empty grid, a missing grid and a failed call.
    ''' </summary>
    Public Function GenerateGrid(accountName As String, DPI As Integer) As Byte() Implements IFenrirexWinDLACOM.GenerateGrid
        log.AddHeader1("GenerateGrid")
        Dim pin As Byte()

        Try
            pin = pipeProxy.GenerateGrid(accountName, DPI)

            If pin Is Nothing OrElse pin.Length = 0 Then
                log.AddText("GenerateGrid is nothing", True)
                log.AddLineBlank()
                Return Nothing
            Else
                log.AddText("GenerateGrid is populated. Returning Grid Array.", True)
                log.AddLineBlank()
                Return pin
            End If

        Catch ex As Exception
            log.AddText("Error: " & ex.ToString, True)
            log.AddLineBlank()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' On failure it returns String.Empty, which looks the same to the caller as an empty phrase
    ''' returned by the service.
    ''' </summary>
    Public Function GeneratePhrase(accountName As String) As String Implements IFenrirexWinDLACOM.GeneratePhrase
        log.AddHeader1("GeneratePhrase")

        Try
            Dim generatePhraseResult As String

            generatePhraseResult = pipeProxy.GeneratePhrase(accountName)

            log.AddText("proxyGeneratePhrase: " & generatePhraseResult, True)
            log.AddLineBlank()

            Return generatePhraseResult
        Catch ex As Exception
            log.AddText("Error: " & ex.ToString, True)
            log.AddLineBlank()

            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Passes the service's code through unchanged. When the call throws, the caller gets 8, the
    ''' ServiceNotAvailable value.
    ''' </summary>
    Public Function ValidateUser(accountName As String, PIN As String) As Integer Implements IFenrirexWinDLACOM.ValidateUser
        log.AddHeader1("ValidateUser")

        Try
            Dim validateUserResult As Integer

            validateUserResult = pipeProxy.ValidateUser(accountName, PIN)

            log.AddText("proxyValidateUser: " & validateUserResult, True)
            log.AddLineBlank()

            Return validateUserResult
        Catch ex As Exception
            log.AddText("Error: " & ex.ToString, True)
            log.AddLineBlank()

            Return CInt(RadiusReturnCodes.ServiceNotAvailable)
        End Try
    End Function

    ''' <summary>
    ''' On failure it returns 9, ServerUnavailable from the complexity-check codes, not a value from
    ''' the RADIUS codes that ValidateUser uses.
    ''' </summary>
    Public Function PINgridChangePattern(accountName As String, matrixSize As Integer, pattern As String) As Integer Implements IFenrirexWinDLACOM.PINgridChangePattern
        log.AddHeader1("PINgridChangePattern")

        Dim changePatternResult As Integer

        Try
            changePatternResult = pipeProxy.PINgridChangePattern(accountName, matrixSize, pattern)

            log.AddText("proxyPINgridChangePattern: " & changePatternResult, True)
            log.AddLineBlank()

            Return changePatternResult
        Catch ex As Exception
            log.AddText("Error: " & ex.ToString, True)
            log.AddLineBlank()

            Return CInt(ComplexityCheckReturnCodes.ServerUnavailable)
        End Try
    End Function

    ''' <summary>
    ''' On failure it returns 6 (AccountRelatedError) through the same Integer that otherwise
    ''' carries the grid size.
    ''' </summary>
    Public Function GetUserPatternChangeGridSize(accountName As String) As Integer Implements IFenrirexWinDLACOM.GetUserPatternChangeGridSize
        log.AddHeader1("GetUserPatternChangeGridSize")
        Dim size As Integer

        Try
            size = pipeProxy.GetUserPatternChangeGridSize(accountName)
            log.AddText("proxyGetUserPatternChangeGridSize: " & size, True)
            log.AddLineBlank()

            Return size
        Catch ex As Exception
            log.AddText("Error: " & ex.ToString, True)
            log.AddLineBlank()

            Return CInt(ComplexityCheckReturnCodes.AccountRelatedError)
        End Try
    End Function

    ''' <summary>
    ''' Follows the same pattern as GetUserPatternChangeGridSize: on failure it logs the fallback
    ''' value 6 and returns it.
    ''' </summary>
    Public Function GetMinimumPatternSize(accountName As String) As Integer Implements IFenrirexWinDLACOM.GetMinimumPatternSize
        log.AddHeader1("GetMinimumPatternSize")

        Try
            Dim minimumPatternSize As Integer

            minimumPatternSize = pipeProxy.GetMinimumPatternSize(accountName)

            log.AddText("proxyGetMinimumPatternSize: " & minimumPatternSize, True)
            log.AddLineBlank()

            Return minimumPatternSize
        Catch ex As Exception
            log.AddText("Error: " & ex.ToString, True)
            log.AddLineBlank()


            log.AddText("Returning: " & CInt(ComplexityCheckReturnCodes.AccountRelatedError), True)

            Return CInt(ComplexityCheckReturnCodes.AccountRelatedError)
        End Try
    End Function

    ''' <summary>
    ''' On failure it returns 0, the same value as a service answer of False.
    ''' </summary>
    Public Function WorkstationOnlan() As Integer Implements IFenrirexWinDLACOM.WorkstationOnlan
        log.AddHeader1("WorkstationOnlan")
        Dim workstationOnLanResult As Boolean

        Try
            workstationOnLanResult = pipeProxy.WorkstationOnLan()

            log.AddText("proxyWorkstationOnLan: " & workstationOnLanResult, True)
            log.AddLineBlank()

            ' CInt(True) is -1 in Visual Basic, so Math.Abs turns True into 1, while False stays
            ' 0.
            Return Math.Abs(CInt(workstationOnLanResult))
        Catch ex As Exception
            log.AddText("Error: " & ex.ToString, True)
            log.AddLineBlank()
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Shares ValidateUser's fallback: a failed call returns 8 (ServiceNotAvailable).
    ''' </summary>
    Public Function SendRealTimeToken(accountName As String) As Integer Implements IFenrirexWinDLACOM.SendRealTimeToken
        log.AddHeader1("SendRealTimeToken")
        Try
            Dim sendRealTimeTokenResult As Integer

            sendRealTimeTokenResult = pipeProxy.SendRealTimeToken(accountName)

            log.AddText("proxySendRealTimeToken: " & sendRealTimeTokenResult, True)
            log.AddLineBlank()

            Return sendRealTimeTokenResult
        Catch ex As Exception
            log.AddText("Error: " & ex.ToString, True)
            log.AddLineBlank()
            Return CInt(RadiusReturnCodes.ServiceNotAvailable)
        End Try
    End Function

    ''' <summary>
    ''' A failed call returns 0, so callers cannot tell it apart from a service answer of 0.
    ''' </summary>
    Public Function ServiceOperational() As Integer Implements IFenrirexWinDLACOM.ServiceOperational
        log.AddHeader1("ServiceOperational")

        Try
            Dim response As Integer
            response = pipeProxy.ServiceOperational

            log.AddText("proxyServiceOperational: " & response, True)
            log.AddLineBlank()

            Return response
        Catch ex As Exception
            log.AddText("Error: " & ex.ToString, True)
            log.AddLineBlank()
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Takes no account name; the same length is requested for every caller.
    ''' </summary>
    Public Function GetMinimumPINPassPinCodeLength() As Integer Implements IFenrirexWinDLACOM.GetMinimumPINPassPinCodeLength
        log.AddHeader1("GetMinimumPINPassPinCodeLength")

        Try
            Dim passPinCodeLength As Integer
            passPinCodeLength = pipeProxy.GetMinimumPINPassPinCodeLength

            log.AddText("proxyGetMinimumPINPassPinCodeLength: " & passPinCodeLength, True)
            log.AddLineBlank()
            Return passPinCodeLength
        Catch ex As Exception
            log.AddText("Error: " & ex.ToString, True)
            ' The fallback of 4 is written to the log and also returned, so the log matches what
            ' the caller received.
            log.AddText("Returing: 4", True) '' default PassPin Length is 4
            log.AddLineBlank()
            Return 4
        End Try
    End Function

    ''' <summary>
    ''' On failure it returns 0, the same value the service could return.
    ''' </summary>
    Public Function GetProvisionedProductPerUser(accountName As String) As Integer Implements IFenrirexWinDLACOM.GetProvisionedProductPerUser
        log.AddHeader1("GetProvisionedProductPerUser")
        Try
            Dim provisionedProductResult As Integer

            provisionedProductResult = pipeProxy.GetProvisionedProductPerUser(accountName)

            log.AddText("proxyGetProvisionedProductPerUser: " & provisionedProductResult, True)
            log.AddLineBlank()

            Return provisionedProductResult
        Catch ex As Exception
            log.AddText("Error: " & ex.ToString, True)
            log.AddLineBlank()
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' On failure it returns 0, following the same pattern as GetProvisionedProductPerUser.
    ''' </summary>
    Public Function DetermineChangeTechnology(accountName As String) As Integer Implements IFenrirexWinDLACOM.DetermineChangeTechnology
        log.AddHeader1("DetermineChangeTechnology")
        Try
            Dim determineTechnologyResult As Integer

            determineTechnologyResult = pipeProxy.DetermineChangeTechnology(accountName)

            log.AddText("proxyDetermineChangeTechnology: " & determineTechnologyResult, True)
            log.AddLineBlank()

            Return determineTechnologyResult
        Catch ex As Exception
            log.AddText("Error: " & ex.ToString, True)
            log.AddLineBlank()
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other methods, this one passes its result through Logfile.FormatPassword before
    ''' logging it.
    ''' </summary>
    Public Function ValidateUserAdPasswordless(accountName As String, PIN As String) As String Implements IFenrirexWinDLACOM.ValidateUserAdPasswordless
        log.AddHeader1("ValidateUserAdPasswordless")

        Try
            Dim validateUserResult As String

            validateUserResult = pipeProxy.ValidateUserAdPasswordless(accountName, PIN)

            log.AddText("proxyValidateUserAdPasswordless: " & Logfile.FormatPassword(validateUserResult, ""), True)
            log.AddLineBlank()

            Return validateUserResult
        Catch ex As Exception
            log.AddText("Error: " & ex.ToString, True)
            log.AddLineBlank()
            ' CStr of an enum value gives its number as text, so the caller receives "8" on
            ' failure.
            Return CStr(RadiusReturnCodes.ServiceNotAvailable)
        End Try
    End Function

    ''' <summary>
    ''' On failure it returns 0 as the field count.
    ''' </summary>
    Public Function DetermineDisplayFields(accountName As String) As Integer Implements IFenrirexWinDLACOM.DetermineDisplayFields
        log.AddHeader1("DetermineDisplayFields")
        Try
            Dim fieldCount As Integer

            fieldCount = pipeProxy.DetermineDisplayFields(accountName)

            log.AddText("proxyDetermineDisplayFields: " & fieldCount, True)
            log.AddLineBlank()

            Return fieldCount
        Catch ex As Exception
            log.AddText("Error: " & ex.ToString, True)
            log.AddLineBlank()
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' On failure it returns 1; on success it returns whatever code the service sends.
    ''' </summary>
    Public Function SaveVaultAdPassword(accountName As String, password As String) As Integer Implements IFenrirexWinDLACOM.SaveVaultAdPassword
        log.AddHeader1("SaveVaultAdPassword")
        Try
            Dim response As Integer

            response = pipeProxy.SaveVaultAdPassword(accountName, password)

            log.AddText("proxySaveVaultAdPassword: " & response, True)
            log.AddLineBlank()
            Return response
        Catch ex As Exception
            log.AddText("Error: " & ex.ToString, True)
            log.AddLineBlank()

            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Converts the service's Boolean the same way as WorkstationOnlan, so True gives 1 and False
    ''' gives 0. A failed call also gives 0.
    ''' </summary>
    Public Function AdPasswordExistsInVault(accountName As String) As Integer Implements IFenrirexWinDLACOM.AdPasswordExistsInVault
        log.AddHeader1("AdPasswordExistsInVault")
        Try
            Dim response As Boolean

            response = pipeProxy.AdPasswordExistsInVault(accountName)

            log.AddText("proxyAdPasswordExistsInVault: " & response, True)
            log.AddLineBlank()
            Return Math.Abs(CInt(response))
        Catch ex As Exception
            log.AddText("Error: " & ex.ToString, True)
            log.AddLineBlank()

            Return 0
        End Try
    End Function

#Region "Enums"
    ' Maps the return codes for the server
    Private Enum RadiusReturnCodes
        Succeeded = 0
        InvalidAccount = 1
        InvalidPIN = 2

        AccountExpired = 5
        AccountBlocked = 7

        ''' <summary>
        ''' The only member this class returns. It is the fallback, 8, in ValidateUser,
        ''' SendRealTimeToken and ValidateUserAdPasswordless.
        ''' </summary>
        ServiceNotAvailable = 8
        NumberofRetriesExceeded = 10

        AccessChallenge = 11
        RequireMIPChange = 13

        DatabaseRelatedError = 95

        AccountRelatedErrors = 111
    End Enum

    ' Maps the return codes for the server
    Private Enum ComplexityCheckReturnCodes
        Succeeded = 0
        InvalidLength = 1

        BlockSequentialStraightLines = 2
        BlockSinglePlane = 3
        RestrictSequentialLinearAdjacencies = 4
        RestrictCellRepeatUsage = 5

        ''' <summary>
        ''' Returned as 6 by GetUserPatternChangeGridSize and GetMinimumPatternSize when the call
        ''' fails.
        ''' </summary>
        AccountRelatedError = 6
        DirectorySettingsError = 7
        HistoryUsed = 8
        ''' <summary>
        ''' Returned as 9 by PINgridChangePattern when the call fails.
        ''' </summary>
        ServerUnavailable = 9
        ChangedWithinLastDays = 10
        AccessDenied = 11
    End Enum
#End Region
End Class

''' <summary>
''' The WCF contract that pipeFactory builds channels from. The namespace and operation names form
''' the message actions, so they have to match the service's contract.
''' </summary>
<System.ServiceModel.ServiceContract(Namespace:="http://FenrirexWinDLAClientService")>
Interface IFenrirexWinDLA

    <System.ServiceModel.OperationContract()>
    Function GenerateGrid(ByVal accountName As String, ByVal DPISize As Integer) As Byte()

    <System.ServiceModel.OperationContract()>
    Function GeneratePhrase(ByVal accountName As String) As String

    <System.ServiceModel.OperationContract()>
    Function GeneratePin(ByVal accountName As String) As String

    <System.ServiceModel.OperationContract()>
    Function ValidateUser(ByVal accountName As String, ByVal PIN As String) As Integer

    <System.ServiceModel.OperationContract()>
    Function PINgridChangePattern(ByVal accountName As String, ByVal matrixSize As Integer, ByVal pattern As String) As Integer

    <System.ServiceModel.OperationContract()>
    Function GetUserPatternChangeGridSize(ByVal accountName As String) As Integer

    <System.ServiceModel.OperationContract()>
    Function GetMinimumPatternSize(ByVal accountName As String) As Integer

    ''' <summary>
    ''' Returns Boolean here, while the COM interface exposes Integer. WinDLACOM bridges the two
    ''' with Math.Abs(CInt(...)).
    ''' </summary>
    <System.ServiceModel.OperationContract()>
    Function WorkstationOnLan() As Boolean

    <System.ServiceModel.OperationContract()>
    Function SendRealTimeToken(ByVal accountName As String) As Integer

    <System.ServiceModel.OperationContract()>
    Function GetMinimumPINPassPinCodeLength() As Integer

    <System.ServiceModel.OperationContract()>
    Function GetProvisionedProductPerUser(ByVal accountName As String) As Integer

    <System.ServiceModel.OperationContract()>
    Function DetermineChangeTechnology(ByVal accountName As String) As Integer

    <System.ServiceModel.OperationContract()>
    Function ServiceOperational() As Integer

    <System.ServiceModel.OperationContract()>
    Function ValidateUserAdPasswordless(ByVal accountName As String, ByVal PIN As String) As String

    <System.ServiceModel.OperationContract()>
    Function DetermineDisplayFields(ByVal accountName As String) As Integer

    <System.ServiceModel.OperationContract()>
    Function SaveVaultAdPassword(ByVal accountName As String, ByVal password As String) As Integer

    <System.ServiceModel.OperationContract()>
    Function AdPasswordExistsInVault(ByVal accountName As String) As Boolean

End Interface
