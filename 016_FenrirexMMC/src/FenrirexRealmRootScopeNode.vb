' Fills the "Realms" node with one FenrirexRealmScopeNode per row of the realms table, and each
' child shows that realm's external users. As with the domains node, refresh is enabled and the
' list is built only for a valid admin. OnRefresh turns any exception into a failed status and a
' message box. Unlike the other refresh methods, RefreshRealmList accepts a Nothing status and
' then skips all progress and completion calls, so it can run outside an MMC async operation.
Imports Fenrirex.Core
Imports Microsoft.ManagementConsole
Imports System.Windows.Forms

Public Class FenrirexRealmRootScopeNode

    Inherits ScopeNode

    Public Sub New()

        ' get the connection
        Dim connection As AbstractConnection = Singleton.Instance.Connection
        ' set display properties
        Me.DisplayName = "Realms"
        Me.ImageIndex = IconTypes.Realm

        If DirectCast(Me.SnapIn, FenrirexServerSnapIn).ValidAdmin Then
            'support menu item on parent
            Me.EnabledStandardVerbs = StandardVerbs.Refresh
        End If

    End Sub


    Protected Overrides Sub OnRefresh(ByVal status As Microsoft.ManagementConsole.AsyncStatus)

        Try
            Me.RefreshRealmList(status)
        Catch ex As Exception
            status.Complete("An error occurred refreshing the list of Realms.", False)
            MsgBox(String.Format("An error occurred refreshing the list of Realms.{0}{1}", vbCrLf, ex.Message), MsgBoxStyle.Critical, "Realms access error")
        End Try

    End Sub

    Friend Sub RefreshRealmList(ByVal status As Microsoft.ManagementConsole.AsyncStatus)

        If DirectCast(Me.SnapIn, FenrirexServerSnapIn).ValidAdmin Then

            ' Every use of status in this method is guarded like this, which is what makes a
            ' Nothing status safe to pass.
            If status IsNot Nothing Then
                status.ReportProgress(0, 1, "Getting Realms...")
            End If

            Dim realms As List(Of System.Tuple(Of String, String, String)) = Fenrirex.Core.RealmManager.GetRealmsTable()

            ' The children are cleared only after the table is read, so a failed read leaves the
            ' old realm nodes in place.
            Me.Children.Clear()
            Dim index As Integer = 1

            'add view descriptions
            Dim realmUserView As New MmcListViewDescription
            realmUserView.DisplayName = "External Realm Users"
            realmUserView.ViewType = GetType(FenrirexRealmUserListView)
            realmUserView.Options = MmcListViewOptions.AutoSelectFirstItem

            ' Item1 is shown as the node name, and Item2, the realm UID, goes into Tag. Item3 is
            ' not read here.
            For Each realm As System.Tuple(Of String, String, String) In realms

                If status IsNot Nothing Then
                    status.ReportProgress(index, realms.Count, String.Format("Adding Realm: {0}", realm.Item1))
                End If
                'add the Realm node to fenrirex server
                Dim n As New FenrirexRealmScopeNode

                n.ViewDescriptions.Add(realmUserView)
                n.ViewDescriptions.DefaultIndex = 0

                'set the realm name in the displayname
                n.DisplayName = realm.Item1
                'set the tag to the Realm UID as this is what will be used for user lookup
                n.Tag = realm.Item2
                Me.Children.Add(n)

                index = index + 1
            Next

            If status IsNot Nothing Then
                status.Complete("Realms loaded.", True)
            End If

        End If

    End Sub

End Class
