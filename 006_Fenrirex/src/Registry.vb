''' <summary>
''' The registry wrapper the parts read their settings through. A path is relative to
''' HKEY_LOCAL_MACHINE unless it names its hive ("HKEY_LOCAL_MACHINE\..." or
''' "HKEY_CURRENT_USER\..."); New() opens the authentication server's key.
''' </summary>
Public Class Registry

    Public Const AuthenticationServerPath As String = "SOFTWARE\Fenrirex\Authentication Server"

    Private ReadOnly _hive As RegistryKey
    Private ReadOnly _path As String

    Public Sub New()
        Me.New(AuthenticationServerPath)
    End Sub

    Public Sub New(path As String)
        _hive = Microsoft.Win32.Registry.LocalMachine
        _path = path
        For Each hive In {Microsoft.Win32.Registry.LocalMachine, Microsoft.Win32.Registry.CurrentUser}
            If path.StartsWith(hive.Name & "\", StringComparison.OrdinalIgnoreCase) Then
                _hive = hive
                _path = path.Substring(hive.Name.Length + 1)
            End If
        Next
    End Sub

    Public ReadOnly Property KeyPathExists As Boolean
        Get
            Using key = _hive.OpenSubKey(_path)
                Return key IsNot Nothing
            End Using
        End Get
    End Property

    ''' <summary>The value, or defaultValue where the key or the value is missing.</summary>
    Public Function GetValue(name As String, kind As RegistryValueKind, defaultValue As Object) As Object
        Using key = _hive.OpenSubKey(_path)
            If key Is Nothing Then Return defaultValue
            Return key.GetValue(name, defaultValue)
        End Using
    End Function

    ''' <summary>Creates the key where it is missing.</summary>
    Public Sub SetValue(name As String, value As Object)
        Using key = _hive.CreateSubKey(_path)
            key.SetValue(name, value)
        End Using
    End Sub

    Public Sub DeleteValue(name As String)
        Using key = _hive.OpenSubKey(_path, True)
            If key IsNot Nothing Then key.DeleteValue(name, False)
        End Using
    End Sub

    ''' <summary>The FIDO credential provider's (003) key.</summary>
    Public Shared ReadOnly Property Fido As New Registry("SOFTWARE\Fenrirex\Fido")

    ''' <summary>The key itself, created where it is missing; the caller closes it.</summary>
    Public Function GetKey() As RegistryKey
        Return _hive.CreateSubKey(_path)
    End Function

    Public Function GetValueNames() As String()
        Using key = _hive.OpenSubKey(_path)
            If key Is Nothing Then Return New String() {}
            Return key.GetValueNames()
        End Using
    End Function

End Class
