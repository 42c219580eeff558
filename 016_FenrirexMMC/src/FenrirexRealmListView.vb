' Shows the external realms under a FenrirexRealmRootScopeNode as tiles and lets the user add a
' realm by name. OnInitialize registers the "AddRealm" action and loads the list through the scope
' node. OnAction matches that tag, passes the typed name to RealmManager.Create and, on success,
' reloads the same list.
Imports Microsoft.ManagementConsole
Imports Fenrirex.Core
Public Class FenrirexRealmListView
    Inherits MmcListView

    Public Sub New()
        MyBase.New()
    End Sub


    Protected Overrides Sub OnInitialize(ByVal status As Microsoft.ManagementConsole.AsyncStatus)
        Me.ScopeNode.SelectedImageIndex = 17
        MyBase.OnInitialize(status)
        Me.Mode = MmcListViewMode.Tile
        Me.DescriptionBarText = "External Realms"
        ' The tag "AddRealm" is what OnAction matches on, so both strings must change together.
        Me.ActionsPaneItems.Add(New Microsoft.ManagementConsole.Action("Add Realm", "Create a new Fenrirex Realm.", 11, "AddRealm"))
        Try
            ' The scope node must be a FenrirexRealmRootScopeNode. A failed load is shown in a
            ' message box and the view still opens.
            CType(Me.ScopeNode, FenrirexRealmRootScopeNode).RefreshRealmList(status)
        Catch ex As Exception
            MsgBox(String.Format("An error occurred building the list of realms.{0}{1}", vbNewLine, ex.Message), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Realms access error")
        End Try
    End Sub


    Protected Overrides Sub OnAction(ByVal action As Microsoft.ManagementConsole.Action, ByVal status As Microsoft.ManagementConsole.AsyncStatus)
        Dim tag As String = CType(action.Tag, String)


        If tag = "AddRealm" Then

            Dim input As String = InputBox(String.Format("Enter the name of the new Realm.{0}{1}Note: Only Alphanumberic, dot and underscore characters are permitted.", vbNewLine, vbNewLine), "Add Realm")
            ' A cancelled or empty input box gives an empty string, so nothing is created.
            If Not String.IsNullOrEmpty(input) Then

                Try
                    ' A False result means the realm was not added and the list is left as it was;
                    ' an exception is shown with its own message instead.
                    If RealmManager.Create(input) Then
                        CType(Me.ScopeNode, FenrirexRealmRootScopeNode).RefreshRealmList(status)
                    Else
                        MsgBox(String.Format("The Realm ""{0}"" could not be added.", input), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Add Realm")
                    End If

                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Add Realm")
                End Try

            End If

        End If

    End Sub

End Class
