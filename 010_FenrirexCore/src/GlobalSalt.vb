Imports System.DirectoryServices

''' <summary>
''' The salt of PinGrid hashes made before each user had a salt of its own: the GUID of the
''' directory object that holds the global settings.
''' </summary>
Partial Public Class GlobalSettings

    Public ReadOnly Property GlobalSalt As String
        Get
            Return DirectCast(Singleton.Instance().Connection, ActiveDirectoryConnection).GetGlobalSettingsGuid()
        End Get
    End Property

End Class

Partial Public Class ActiveDirectoryConnection

    ''' <summary>The GUID of the global settings object; empty when there is none.</summary>
    Friend Function GetGlobalSettingsGuid() As String
        Using entry As DirectoryEntry = GetResourceDirectoryEntry(Resources.GlobalSettings)
            Return If(entry Is Nothing, String.Empty, entry.Guid.ToString())
        End Using
    End Function

End Class
