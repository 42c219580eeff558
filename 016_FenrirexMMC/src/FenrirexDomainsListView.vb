Imports Microsoft.ManagementConsole
Imports Fenrirex.Core
Public Class FenrirexDomainsListView
   Inherits MmcListView

    Public Sub New()
        MyBase.New()
    End Sub


''' <summary>
''' The scope node must be a FenrirexDomainsRootScopeNode. Load errors are shown in a message box
''' and initialisation still completes. Verbs are disabled, so domains cannot be changed here.
''' </summary>
Protected Overrides Sub OnInitialize(ByVal status As Microsoft.ManagementConsole.AsyncStatus)
    Me.ScopeNode.SelectedImageIndex = 4
    MyBase.OnInitialize(status)
    Me.Mode = MmcListViewMode.Tile
    Me.DescriptionBarText = "Domains in the Active Directory Forest"
    Me.SelectionData.EnabledStandardVerbs = StandardVerbs.None

    Try
        CType(Me.ScopeNode, FenrirexDomainsRootScopeNode).RefreshDomainsList(status)
    Catch ex As Exception
        MsgBox(String.Format("An error occurred building the list of domains.{0}{1}", vbNewLine, ex.Message), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Domains access error")
    End Try
End Sub

End Class
