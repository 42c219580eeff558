' Top-level list view for the root node: a plain list whose description bar states the Active
' Directory connection, with no standard verbs for selected items.
Imports Microsoft.ManagementConsole
Imports Fenrirex.Core
Public Class FenrirexRootListView
    Inherits MmcListView

    Public Sub New()
        MyBase.New()
    End Sub


    Protected Overrides Sub OnInitialize(ByVal status As Microsoft.ManagementConsole.AsyncStatus)
        MyBase.OnInitialize(status)
        Me.ScopeNode.SelectedImageIndex = 15
        Me.Mode = MmcListViewMode.List
        Me.DescriptionBarText = "Connected to Active Directory"
        'allow no actions in the listview
        Me.SelectionData.EnabledStandardVerbs = StandardVerbs.None

    End Sub

End Class
