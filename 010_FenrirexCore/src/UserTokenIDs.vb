Imports System.Linq

''' <summary>
''' The device list in the form profiles held it before devices had their own seeds, as the admin
''' console edits it: one "enabled:type:id" entry a device (enabled 1 or 0, type a DeviceTypes
''' number), and one remote seed for all of a user's devices, derived from the user seed.
''' </summary>
Partial Public Class User

    Private _enableRemoteSeed As Boolean?

    ''' <summary>
    ''' Setting it adds the listed devices the user lacks, enables or disables the others as
    ''' listed (a device whose type changed is added again) and removes the devices not listed.
    ''' </summary>
    Public Property TokenIDs As String()
        Get
            Return If(Devices, New List(Of Device)).Select(Function(d) $"{If(d.Enabled, 1, 0)}:{CInt(d.DeviceType)}:{d.DeviceId}").ToArray()
        End Get
        Set(value As String())
            Dim listed As New List(Of String)
            For Each tokenId As String In If(value, New String() {})
                Dim parts As String() = tokenId.Replace(" ", "").Split(":"c)
                Dim enabled As Boolean = CInt(parts(0)) <> 0
                Dim deviceType As DeviceTypes = CType(CInt(parts(1)), DeviceTypes)
                listed.Add(parts(2))
                Dim existing As Device = Devices.Find(Function(d) d.DeviceId = parts(2))
                If existing IsNot Nothing AndAlso existing.DeviceType <> deviceType Then
                    RemoveTokenHardware(existing.DeviceId)
                    existing = Nothing
                End If
                If existing Is Nothing Then
                    AddTokenHardware(enabled, deviceType, parts(2), TokenRegistrationType.Manual, If(EnableRemoteSeed, GetUserRemoteSeed(), String.Empty), False)
                Else
                    TokenHardwareEnabled(enabled, existing.DeviceId)
                End If
            Next
            For Each unlisted As Device In Devices.Where(Function(d) Not listed.Contains(d.DeviceId)).ToList()
                RemoveTokenHardware(unlisted.DeviceId)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Whether the user's token devices (types up to YubiKey) take the user's remote seed. Turning
    ''' it on gives that seed to those that have none; turning it off takes it from those that have it.
    ''' </summary>
    Public Property EnableRemoteSeed As Boolean
        Get
            If _enableRemoteSeed Is Nothing Then
                Dim seed As String = GetUserRemoteSeed()
                _enableRemoteSeed = seed.Length > 0 AndAlso Devices.Any(Function(d) d.RemoteSeed = seed)
            End If
            Return _enableRemoteSeed.Value
        End Get
        Set(value As Boolean)
            _enableRemoteSeed = value
            Dim seed As String = GetUserRemoteSeed()
            For Each device As Device In Devices.Where(Function(d) d.DeviceType <= DeviceTypes.YubiKey)
                If value AndAlso String.IsNullOrEmpty(device.RemoteSeed) Then
                    device.RemoteSeed = seed
                    _Modified = True
                ElseIf Not value AndAlso seed.Length > 0 AndAlso device.RemoteSeed = seed Then
                    device.RemoteSeed = String.Empty
                    _Modified = True
                End If
            Next
        End Set
    End Property

    ''' <summary>The user's remote seed: a hash of the user seed; empty while the user has no seed.</summary>
    Public Function GetUserRemoteSeed() As String
        If String.IsNullOrEmpty(UserSeed) Then Return String.Empty
        Return SymmetricCrypto.GetRemoteSeedHash(UserSeed)
    End Function

End Class
