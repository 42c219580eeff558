' Result view for the roles node: it shows a report list with no standard verbs and has the owning
' scope node fill it.
Imports Microsoft.ManagementConsole
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports Fenrirex.Core

Public Class FenrirexRoleListView
    Inherits MmcListView


    Protected Overrides Sub OnInitialize(ByVal status As AsyncStatus)
        MyBase.OnInitialize(status)

        ScopeNode.SelectedImageIndex = 20


        Mode = MmcListViewMode.Report
        DescriptionBarText = "Fenrirex Roles"
        SelectionData.EnabledStandardVerbs = StandardVerbs.None

        Try
            ' A scope node of another type or a failed load is shown in a message box, not thrown.
            CType(ScopeNode, FenrirexRoleRootScopeNode).RefreshRoleList(status)
        Catch ex As Exception
            MsgBox("An error occurred building the list of roles." & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, "Build Roles")
        End Try

    End Sub


End Class
