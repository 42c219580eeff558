' Edits a list of profiles kept as three parallel multi-string registry values under the current
' user's key, where index i of each value belongs to the same profile. Load reads the values,
' decrypts each remote seed and fills the grid. Ok validates the rows, encrypts the seeds and
' writes all three values back. systemID must be set before the form loads, because it is part of
' the seed key. The _quietClose flag decides whether closing asks for confirmation.
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.Security.Principal

Public Class frmEdit

    ''' <summary>
    ''' Opened writable in Load and reused by Ok to rewrite the values.
    ''' </summary>
    Private _registryIO As RegistryKey
    ''' <summary>
    ''' Combined with the Windows account name to form the seed encryption key. A different value
    ''' makes stored seeds fail to decrypt, so they load blank.
    ''' </summary>
    Public Property systemID() As String
        Get
            Return Me._systemID
        End Get
        Set(ByVal value As String)
            Me._systemID = value
        End Set
    End Property
    Private _systemID As String
    Private _deviceTypeSeed As String

#Region "Events"

    Private Sub frmEdit_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        _registryIO = Registry.CurrentUser.OpenSubKey("SOFTWARE\Fenrirex\" & Application.ProductName, True)
        _quietClose = False
        lblBuildVersion.Text = "Version: " & Application.ProductVersion

        Dim ProfileNames As New List(Of String)
        Dim MatrixSizes As New List(Of String)
        Dim RemoteSeeds As New List(Of String)

        ProfileNames.AddRange(_registryIO.GetValue("ProfileNames"))
        MatrixSizes.AddRange(_registryIO.GetValue("MatrixSizes"))
        RemoteSeeds.AddRange(_registryIO.GetValue("RemoteSeeds"))

        ' A "-" marks a profile with no seed. A seed that fails to decrypt, for example under
        ' another user, loads as an empty cell instead of raising an error.
        For i As Integer = 0 To RemoteSeeds.Count - 1
            If RemoteSeeds(i) = "-" Then
                RemoteSeeds(i) = ""
            Else
                Try
                    RemoteSeeds(i) = FIPSCrypto.Decrypt(RemoteSeeds(i), systemID & WindowsIdentity.GetCurrent.Name)
                Catch ex As Exception
                    RemoteSeeds(i) = ""
                End Try
                'If the crytpography was succesful but returned Nothing, set the remote seed to an empty string.
                If RemoteSeeds(i) Is Nothing Then RemoteSeeds(i) = ""
            End If
        Next

        Try
            dgvProfiles.Rows.Clear()
            For i As Integer = 0 To ProfileNames.Count - 1
                ' MatrixSizes and RemoteSeeds must have at least as many entries as ProfileNames.
                ' A shorter list throws here and is handled by the Catch below.
                dgvProfiles.Rows.Add(ProfileNames(i), MatrixSizes(i), RemoteSeeds(i))
            Next
            ' The grid may begin editing its first cell before the rows are filled, so the cell
            ' being edited is reloaded; otherwise Ok would save it blank.
            dgvProfiles.RefreshEdit()
        Catch ex As Exception
            MsgBox("There was a problem loading the profiles. Please restart the application and try again.", MsgBoxStyle.Critical, Application.ProductName)
            ' Closing quietly skips the cancel prompt, since there are no edits to lose.
            _quietClose = True
            Me.Close()
        End Try
    End Sub

    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        Dim ProfileNames As New List(Of String)
        Dim MatrixSizes As New List(Of String)
        Dim RemoteSeeds As New List(Of String)
        dgvProfiles.EndEdit()
        Dim EncRemoteSeed As String
        Dim remoteSeedTooShort As Boolean

        ' The count includes the grid's new-row placeholder, so 1 means there are no real
        ' profiles. A Default 6x6 profile is added so at least one profile is always saved.
        If dgvProfiles.Rows.Count = 1 Then
            'add a new row.
            dgvProfiles.Rows.Add("Default", "6x6", "")
        End If

        ' The last row is skipped as the placeholder. A row with a blank name is dropped entirely.
        ' A blank size becomes "6x6" and a blank seed is stored as "-". For example, ("Work", "",
        ' "abcdefghij") is saved as "Work", "6x6" and the encrypted "ABCDEFGHIJ".
        For row As Integer = 0 To dgvProfiles.Rows.Count - 1 - 1
            If dgvProfiles.Rows(row).Cells(0).Value IsNot Nothing And dgvProfiles.Rows(row).Cells(0).Value <> "" Then
                ProfileNames.Add(dgvProfiles.Rows(row).Cells(0).Value)
                If dgvProfiles.Rows(row).Cells(1).Value Is Nothing Or dgvProfiles.Rows(row).Cells(1).Value = "" Then
                    MatrixSizes.Add("6x6")
                Else
                    MatrixSizes.Add(dgvProfiles.Rows(row).Cells(1).Value)
                End If
                If dgvProfiles.Rows(row).Cells(2).Value Is Nothing Or dgvProfiles.Rows(row).Cells(2).Value = "" Then
                    RemoteSeeds.Add("-")
                Else
                    ' Any other length, 9 or 11 alike, is stored as "-" and triggers the warning
                    ' shown after saving.
                    If CStr(dgvProfiles.Rows(row).Cells(2).Value).Length <> 10 Then
                        'Remote Seeds must be 10 characters in length to be valid.
                        RemoteSeeds.Add("-")
                        remoteSeedTooShort = True
                    Else
                        ' The key pairs systemID with the current user's account name, so a seed only
                        ' decrypts for the same system ID and user.
                        EncRemoteSeed = FIPSCrypto.Encrypt(dgvProfiles.Rows(row).Cells(2).Value.ToString.ToUpper, systemID & WindowsIdentity.GetCurrent.Name)
                        RemoteSeeds.Add(EncRemoteSeed)
                    End If
                End If
            End If
        Next

        'Remove Everything 
        _registryIO.DeleteValue("ProfileNames")
        _registryIO.DeleteValue("MatrixSizes")
        _registryIO.DeleteValue("RemoteSeeds")

        'Add Everything.
        _registryIO.SetValue("ProfileNames", ProfileNames.ToArray, RegistryValueKind.MultiString)
        _registryIO.SetValue("MatrixSizes", MatrixSizes.ToArray, RegistryValueKind.MultiString)
        _registryIO.SetValue("RemoteSeeds", RemoteSeeds.ToArray, RegistryValueKind.MultiString)

        If remoteSeedTooShort Then
            MsgBox("A Remote Seed shorter than 10 characters was entered and has been removed. Please re-enter a 10 character Remote Seed.", MsgBoxStyle.Exclamation, Application.ProductName)
        End If

        ' The edits are saved, so the close skips the confirmation prompt.
        _quietClose = True
        Me.Close()

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private _quietClose As Boolean
    ''' <summary>
    ''' Any close not flagged quiet asks for confirmation, whether it comes from Cancel or the title
    ''' bar. Answering No cancels the close and keeps the form open.
    ''' </summary>
    Private Sub frmEdit_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If Not _quietClose Then
            If MsgBox("Are you sure you want to cancel, any changes will be lost?", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, Application.ProductName) = MsgBoxResult.No Then
                e.Cancel = True
                Exit Sub
            End If
        End If

    End Sub
    Private Sub mnuRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRemove.Click
        Try
            ' Removing throws when there is no current row or the current row is the uncommitted
            ' placeholder. The error is ignored, so the menu item then does nothing.
            dgvProfiles.Rows.Remove(dgvProfiles.CurrentRow)
        Catch ex As Exception

        End Try
    End Sub
    Private Sub grid_CellFormatting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellFormattingEventArgs) Handles dgvProfiles.CellFormatting
        If e.ColumnIndex <> -1 AndAlso dgvProfiles.Columns(e.ColumnIndex).Name = "RemoteSeed" AndAlso Not e.Value Is Nothing Then
            ' Only the displayed text is masked, so a 10-character seed shows as ten dots. The
            ' cell value keeps the plain seed, which Ok reads and encrypts.
            e.Value = New String("●"c, e.Value.ToString.Length)
        End If
    End Sub

#End Region

End Class
