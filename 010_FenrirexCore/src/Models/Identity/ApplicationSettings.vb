' Defines per-application configuration records. FidoSettings is a value type with its own
' equality and an empty default. ApplicationSettings carries an application's client id, logon
' options and password reset options. GetClientId derives a unique client id by reading the
' application list from the global settings and appending a counter until no existing application
' uses the candidate.
Imports Newtonsoft.Json.Converters

Namespace Models.Identity
Public Structure FidoSettings

    Public Property AllowDeviceBoundPasskeys As Boolean

    Public Property AllowSyncedPasskeys As Boolean

    Public Property ManageWindowsPassword As Boolean

    Public Property UseRandomizedPassword As Boolean

    Public Property OnlyAllowTheFollowingDevices As Boolean

    Public Property AllowedSecurityKeys As List(Of Guid)

    ''' <summary>
    ''' The default structure, with all flags False and AllowedSecurityKeys Nothing; IsEmpty
    ''' compares against it through the Equals override below.
    ''' </summary>
    Public Shared ReadOnly Property Empty() As FidoSettings = Nothing

    Public Function IsEmpty() As Boolean
        Return Equals(Empty)
    End Function

    ''' <summary>
    ''' Compares the five flags first and returns False at the first difference, then leaves the key
    ''' lists to IsArraySame. A non-FidoSettings argument makes DirectCast throw, and the Catch
    ''' turns that into False.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If (obj Is Nothing) Then
            Return False
        End If
        Try
            Dim compareTo = DirectCast(obj, FidoSettings)
            If (compareTo.AllowDeviceBoundPasskeys <> AllowDeviceBoundPasskeys) Then Return False
            If (compareTo.AllowSyncedPasskeys <> AllowSyncedPasskeys) Then Return False
            If (compareTo.ManageWindowsPassword <> ManageWindowsPassword) Then Return False
            If (compareTo.UseRandomizedPassword <> UseRandomizedPassword) Then Return False
            If (compareTo.OnlyAllowTheFollowingDevices <> OnlyAllowTheFollowingDevices) Then Return False
            Return IsArraySame(compareTo.AllowedSecurityKeys, AllowedSecurityKeys)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Overrides Function ToString() As String
        If IsEmpty() Then
            Return "Empty"
        Else
            Return $"AllowDeviceBoundPasskeys : {AllowDeviceBoundPasskeys}, AllowSyncedPasskeys : {AllowSyncedPasskeys}, ManageWindowsPassword : {ManageWindowsPassword}, UseRandomizedPassword : {UseRandomizedPassword}, OnlyAllowTheFollowingDevices : {OnlyAllowTheFollowingDevices}"
        End If
    End Function
End Structure

Public Class ApplicationSettings

    Public Const SelfServiceClientId As String = "internal.selfservice"
    Public Const WebManagementClientId As String = "internal.webmanagement"
    Public Const DesktopWebLogonClientId As String = "internal.desktop"
    Public Const WindowsClientId As String = "system.windows"
    Public Const CertificateClientId As String = "system.mtls"

    'Pre configured applications
    Public Const Microsoft365ClientId As String = "preconfig.microsoft365"

    Public Property Enabled As Boolean

    Public Property ClientId As String

    Public Property ClientName As String

    Public Property ServiceSettings As ServiceSettings

    Public Property Technology As PortalLogonTechnologies

    Public Property DevicelessMfa As Boolean

    Public Property PasswordlessMfa As Boolean

    Public Property AllowAnyTechnology As Boolean

    Public Property PasswordResetEnabled As Boolean

    Public Property PasswordResetOptions As PasswordResetOptions

    Public Property PushIconUrl As String

    Public Property ExternalSchemes As List(Of String)

    Public Sub New()

    End Sub

    Public Sub New(clientId As String)
        Me.ClientId = clientId
    End Sub

    Public Shared Function GetClientId(name As String) As String
        Dim gs As GlobalSettings = Singleton.Instance().GetGlobalSettingsNoCache()
        Dim i As Integer = 0
        ' Spaces are removed first, so a Nothing name throws here and "My App" becomes the base
        ' "MyApp".
        name = name.Replace(" ", "")
        Dim found As Boolean = True
        Dim ret As String = name
        ' Each match bumps the suffix and restarts the full scan, ending only after a pass finds
        ' no match. With MyApp and MyApp1 taken the result is MyApp2; with the base free it is
        ' returned unchanged.
        While found
            found = False
            For Each app As ApplicationSettings In gs.Applications
                If (app.ClientId = ret) Then
                    i += 1
                    ret = $"{name}{i}"
                    found = True
                    Exit For
                End If
            Next
        End While
        Return ret
    End Function

    Public Overrides Function ToString() As String
        ' String.Join throws on a Nothing ExternalSchemes list, so the list must be set before
        ' this is called.
        Return $"ApplicationSettings: (Enabled: {Enabled}, ClientId: {ClientId}, ClientName: {ClientName}, Technology: {Technology}, DevicelessMfa: {DevicelessMfa}, PasswordlessMfa: {PasswordlessMfa}," &
            $" AllowAnyTechnology: {AllowAnyTechnology}, PasswordResetEnabled: {PasswordResetEnabled}, PasswordResetOptions: {PasswordResetOptions}, ExternalSchemes: [{String.Join(",", ExternalSchemes)}])"
    End Function
End Class
End Namespace
