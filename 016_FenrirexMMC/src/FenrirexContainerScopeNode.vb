Imports Fenrirex.Core
Imports Microsoft.ManagementConsole
Imports System.Windows.Forms

''' <summary>
''' A container node whose children are the same type, so the tree can go down any number of levels.
''' The icon given at construction is the one shown when the node is idle.
''' </summary>
Public Class FenrirexContainerScopeNode

    Inherits ScopeNode

    Private _mainIconType As IconTypes

    Public Sub New(ByVal iconType As IconTypes)

        ' set the variables
        _mainIconType = iconType

        ' get the connection
        Dim connection As AbstractConnection = Singleton.Instance.Connection

        ' support menu item on parent
        Me.EnabledStandardVerbs = StandardVerbs.Refresh

        ' set display properties
        Me.ImageIndex = _mainIconType
    End Sub

    ''' <summary>
    ''' The open-folder icon is shown during the refresh. Because the catch does not rethrow, the
    ''' original icon is restored even after a failure.
    ''' </summary>
    Protected Overrides Sub OnRefresh(ByVal status As AsyncStatus)

        ' default the selected view to the first in the list
        Me.ViewDescriptions.DefaultIndex = 0

        Me.ImageIndex = IconTypes.FolderOpen

        ' refresh data in scope and results pane child nodes
        Try
            Me.RefreshContainerList(status)
        Catch ex As Exception
            status.Complete("An error occurred refreshing the list of containers.", False)
            MsgBox("An error occurred refreshing the list of containers." + vbCrLf + ex.Message, MsgBoxStyle.Critical, "Containers access error")
        End Try

        Me.ImageIndex = _mainIconType

    End Sub

    Friend Sub RefreshContainerList(ByVal status As AsyncStatus)

        ' For a non-admin nothing changes, including the icon.
        If DirectCast(Me.SnapIn, FenrirexServerSnapIn).ValidAdmin Then

            Me.ImageIndex = IconTypes.FolderOpen

            status.ReportProgress(0, 1, "Getting Containers...")

            ' Tag holds the container DN set by the parent node. The list is fetched before the
            ' children are cleared, so a failure keeps the old children.
            Dim consList As List(Of System.Tuple(Of String, String, String)) = Singleton.Instance.Connection.GetContainers(CStr(Me.Tag))

            Me.Children.Clear()
            Dim index As Integer = 1

            'add view description
            Dim udlListView As New MmcListViewDescription

            'determine whether to display the MFA User accounts view or the PSM User view

            Dim l As Fenrirex.Core.Licensing.LicenceManager = Singleton.Instance.GetLicenceManager()

            ' Label mapping: both licences give "Fenrirex User Accounts", MFA only gives "MFA User
            ' Accounts", and no MFA licence gives "PSM User Accounts". The last applies even when
            ' neither licence is present.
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

            For Each con As System.Tuple(Of String, String, String) In consList

                status.ReportProgress(index, consList.Count, String.Format("Adding Container: {0}", con.Item1))

                Dim c As FenrirexContainerScopeNode

                ' Item3 is compared to "organizationalUnit" for the icon. Any other value gets a
                ' plain folder.
                If con.Item3 = "organizationalUnit" Then
                    'add the domain node to fenrirex server
                    c = New FenrirexContainerScopeNode(IconTypes.FolderOU)
                Else
                    c = New FenrirexContainerScopeNode(IconTypes.Folder)

                End If

                ' One view description is shared by every child of this refresh.
                c.ViewDescriptions.Add(udlListView)
                c.ViewDescriptions.DefaultIndex = 0

                'set the name in the displayname
                c.DisplayName = con.Item1
                'set the tag to the container Fenrirex DN
                c.Tag = con.Item2
                Me.Children.Add(c)

                index = index + 1
            Next

            status.Complete("Containers loaded.", True)

            Me.ImageIndex = _mainIconType

        End If
    End Sub

End Class
