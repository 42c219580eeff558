' Represents one realm as a scope node whose Tag holds the realm identifier passed to
' RealmManager. The Delete and Rename verbs are offered only when the snap-in reports a valid
' admin. After either operation succeeds, the parent FenrirexRealmRootScopeNode rebuilds its list,
' so this node must sit under such a parent.
Imports Microsoft.ManagementConsole
Imports Fenrirex.Core
Public Class FenrirexRealmScopeNode
    Inherits ScopeNode

    Public Sub New()

        Dim thing As AbstractConnection = Singleton.Instance.Connection
        Me.ImageIndex = 16
        If CType(Me.SnapIn, FenrirexServerSnapIn).ValidAdmin Then
            Me.EnabledStandardVerbs = StandardVerbs.Delete Or StandardVerbs.Rename
        End If

    End Sub

    Protected Overrides Sub OnDelete(ByVal status As Microsoft.ManagementConsole.SyncStatus)

        MyBase.OnDelete(status)
        'do the actual delete operation here..
        status.ReportProgress(0, 1, String.Format("Deleting Realm {0}...", Me.DisplayName))
        Try
            ' DefaultButton2 makes No the default answer, so a stray Enter does not delete.
            If MsgBox(String.Format("Are you sure you want to delete the Realm {0}?", Me.DisplayName), MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, "Delete Realm") = MsgBoxResult.Yes Then
                ' A False result from RealmManager.Delete is reported as the realm still
                ' containing users.
                If RealmManager.Delete(CStr(Me.Tag)) Then
                    CType(Me.Parent, FenrirexRealmRootScopeNode).RefreshRealmList(Nothing)
                    status.Complete("Realm Deleted.", True)
                Else
                    status.Complete("A Realm cannot be deleted if it contains users.", False)
                    MsgBox("A Realm cannot be deleted if it contains users.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Delete Realm")
                End If
            End If
        Catch ex As Exception
            status.Complete(ex.Message, False)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Delete Realm")
        End Try


    End Sub
    Protected Overrides Sub OnRename(ByVal newText As System.String, ByVal status As Microsoft.ManagementConsole.SyncStatus)

        MyBase.OnRename(newText, status)
        status.ReportProgress(0, 1, String.Format("Renaming Realm from {0} to {1}...", Me.DisplayName, newText))
        Try
            ' Any exception from the rename ends the method before the success status, so the
            ' parent list is rebuilt only after a rename that did not throw.
            RealmManager.Rename(CStr(Me.Tag), newText)
            CType(Me.Parent, FenrirexRealmRootScopeNode).RefreshRealmList(Nothing)
        Catch ex As Exception
            status.Complete(ex.Message, False)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Rename Realm")
            Exit Sub
        End Try
        status.Complete("Realm Remamed.", True)

    End Sub


End Class
