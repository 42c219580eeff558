Imports Fenrirex.Core
Imports Microsoft.ManagementConsole
Imports System.Windows.Forms

''' <summary>
''' A domain node. Its tag is the DNS name set by the domains root, which it passes to GetContainers
''' to list the top-level containers.
''' </summary>
Public Class FenrirexDomainScopeNode

    Inherits ScopeNode

    Public Sub New()

        Dim connection As AbstractConnection = Singleton.Instance.Connection
        Me.ImageIndex = IconTypes.ADDomain
        If DirectCast(Me.SnapIn, FenrirexServerSnapIn).ValidAdmin Then
            ' support menu item on parent
            Me.EnabledStandardVerbs = StandardVerbs.Refresh
        End If

    End Sub

    Private Sub Action() Handles MyBase.ActionsActivated


    End Sub

    Protected Overrides Sub OnRefresh(ByVal status As Microsoft.ManagementConsole.AsyncStatus)

        Try
            ' refresh data in scope and results pane child nodes
            Me.RefreshTopLevelContainerList(status)
        Catch ex As Exception
            status.Complete("An error occurred refreshing the list of containers.", False)
            MsgBox("An error occurred refreshing the list of containers." + vbCrLf + ex.Message, MsgBoxStyle.Critical, "Containers access error")
        End Try


    End Sub

    Friend Sub RefreshTopLevelContainerList(ByVal status As Microsoft.ManagementConsole.AsyncStatus)

        If DirectCast(Me.SnapIn, FenrirexServerSnapIn).ValidAdmin Then

            status.ReportProgress(0, 1, "Getting Top Level Containers...")

            ' Here the tag is a domain name, while container nodes pass their DN to the same
            ' GetContainers call.
            Dim topLevelCons As List(Of Tuple(Of String, String, String)) = Singleton.Instance.Connection.GetContainers(CStr(Me.Tag))

            Me.Children.Clear()
            Dim index As Integer = 1

            'add view description
            Dim udlListView As New MmcListViewDescription

            'determine whether to display the MFA User accounts view or the PSM User view

            Dim l As Fenrirex.Core.Licensing.LicenceManager = Singleton.Instance.GetLicenceManager()

            ' The same licence-to-label mapping as FenrirexContainerScopeNode. Keep the two in
            ' step.
            If l.HasLicence(LicenceProducts.Mfa) Then
                If l.HasLicence(LicenceProducts.Psm) Then
                    udlListView.DisplayName = "Fenrirex User Accounts"
                Else
                    udlListView.DisplayName = "MFA User Accounts"
                End If
            Else
                udlListView.DisplayName = "PSM User Accounts"
            End If

            udlListView.ViewType = GetType(FenrirexUserListView)
            udlListView.Options = MmcListViewOptions.AutoSelectFirstItem

            For Each con As Tuple(Of String, String, String) In topLevelCons

                status.ReportProgress(index, topLevelCons.Count, "Adding Container: " + con.Item1)

                ' Children are container nodes, so deeper levels refresh through
                ' RefreshContainerList.
                Dim c As FenrirexContainerScopeNode

                If con.Item3 = "organizationalUnit" Then
                    'add the domain node to fenrirex domain
                    c = New FenrirexContainerScopeNode(IconTypes.FolderOU)
                Else
                    c = New FenrirexContainerScopeNode(IconTypes.Folder)

                End If

                c.ViewDescriptions.Add(udlListView)
                c.ViewDescriptions.DefaultIndex = 0
                'set the name in the displayname
                c.DisplayName = con.Item1
                'set the tag to the container Fenrirex DN
                c.Tag = con.Item2
                Me.Children.Add(c)

                index = index + 1
            Next

            ' Unlike container nodes, this node keeps its icon unchanged while refreshing.
            status.Complete("Top Level Containers loaded.", True)

        End If

    End Sub

End Class
