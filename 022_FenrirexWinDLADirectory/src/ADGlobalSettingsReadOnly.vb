Imports Fenrirex.Core
Imports System.DirectoryServices

''' <summary>
''' Reads the global settings straight from the directory, the partner of ADUserReadOnly: the
''' serviceConnectionPoint that the server keeps them on (found by its keyword in the primary
''' domain) and the settings blob in its serviceBindingInformation attribute.
''' </summary>
Public Class ADGlobalSettingsReadOnly

    Private Const CustomLDAPAttributeXML As String = "serviceBindingInformation"

    ''' <summary>Nothing when the directory holds no global settings.</summary>
    Public Shared Function GetGlobalSettingsDirectoryEntry() As DirectoryEntry
        Log.AddHeader2("GetGlobalSettingsDirectoryEntry")
        Using searcher As DirectorySearcher = Singleton.Instance.GetDomainControllerManager.GetDomainPrimarySearcher()
            searcher.Filter = String.Format("(&(objectClass=serviceConnectionPoint)(keywords={0}))", ActiveDirectoryConnection.GlobalSettingGuid)
            Log.AddText("Searcher Filter: " & searcher.Filter, True)
            Dim result As SearchResult = searcher.FindOne()
            Log.AddText("Global settings found: " & (result IsNot Nothing).ToString, True)
            Return If(result Is Nothing, Nothing, result.GetDirectoryEntry())
        End Using
    End Function

    ''' <summary>The settings XML without its tag; empty when there is none.</summary>
    Public Shared Function GetXmlGlobalSettings() As String
        Log.AddHeader2("GetXmlGlobalSettings")
        Using entry As DirectoryEntry = GetGlobalSettingsDirectoryEntry()
            If entry Is Nothing Then Return String.Empty
            Return GetDataInAttributeTag(entry.Properties(CustomLDAPAttributeXML), LDAPdataType.GlobalSettings)
        End Using
    End Function

End Class
