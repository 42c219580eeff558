Imports Xunit

''' <summary>
''' Every test class is in this collection, so the tests run one at a time, and its fixture points
''' Mono's machine registry at a folder of this test project before any test reads it, so that
''' other test runs on the machine do not see or change these tests' settings.
''' </summary>
<CollectionDefinition("Machine")>
Public Class MachineCollection
    Implements ICollectionFixture(Of MachineRegistry)
End Class

Public Class MachineRegistry
    Public Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "registry"))
    End Sub
End Class

''' <summary>
''' Sets values under an HKLM key for one test, and on Dispose puts the key back as it was: a key
''' the test created is deleted, and a value it replaced gets its old value back.
''' </summary>
Public Class RegistryValues
    Implements IDisposable

    Private ReadOnly _path As String
    Private ReadOnly _created As Boolean
    Private ReadOnly _previous As New Dictionary(Of String, Object)

    Public Sub New(path As String, values As Dictionary(Of String, Object))
        _path = path
        _created = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(path) Is Nothing
        Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(path)
            For Each pair In values
                _previous(pair.Key) = key.GetValue(pair.Key)
                key.SetValue(pair.Key, pair.Value)
            Next
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _created Then
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(_path, False)
            Return
        End If
        Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(_path)
            For Each pair In _previous
                If pair.Value Is Nothing Then key.DeleteValue(pair.Key, False) Else key.SetValue(pair.Key, pair.Value)
            Next
        End Using
    End Sub

End Class
