' Lets an administrator edit a user's token devices and remote seed on a page of an MMC property
' sheet. RefreshData parses each "enabled:type:id" string in User.TokenIDs into a three-column
' grid row. UpdateData rebuilds those strings from the grid, drops duplicates, saves through the
' User object and reloads. Editing handlers set the parent page's Dirty flag, and a reload clears
' it.
Imports System.Windows.Forms
Imports Fenrirex.Core


Public Class MMCUserPropertiesDevicesForm

    ''' <summary>
    ''' The parent page whose Dirty flag this form sets on every edit and clears after each reload.
    ''' </summary>
    Private _propertyPage As FenrirexUserPropertiesDevices
    Private _user As User


    Public Sub New(ByVal parentPropertyPage As FenrirexUserPropertiesDevices, ByVal user As User)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _user = user
        _propertyPage = parentPropertyPage
    End Sub

    Private Sub MMCUserPropertiesDevicesForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Casts each index of the TokenTypes names to the enum and skips index 0, so nine names
        ' give eight dropdown entries.
        For intCounter = 0 To [Enum].GetNames(GetType(TokenTypes)).Length - 1
            If intCounter > 0 Then
                deviceType.Items.Add(Token.TokenToString(CType(intCounter, TokenTypes)))
            End If
        Next

        ' The dropdown height equals the item count, so every type shows without scrolling.
        deviceType.MaxDropDownItems = [Enum].GetNames(GetType(TokenTypes)).Length - 1
    End Sub
    Public Sub RefreshData()
        Dim strTokenEnabled As String
        Dim strTokenType As String
        Dim strTokenID As String

        ' Clearing first keeps a reload after saving from duplicating rows.
        dgvTokenDevices.Rows.Clear()

        If _user.TokenIDs IsNot Nothing Then
            For Each strToken In _user.TokenIDs
                Try
                    ' "1:3:abc" gives "True", the name of type 3, and "abc". The flag goes through
                    ' CInt, so any nonzero number reads as True. A non-numeric part or a missing
                    ' field throws, and the catch skips that row.
                    strTokenEnabled = CBool(CInt(strToken.Split(":"c)(0))).ToString
                    strTokenType = Token.TokenToString(CType(CInt(strToken.Split(":"c)(1)), TokenTypes))
                    ' Only the third field is kept, so text after a further colon is dropped.
                    strTokenID = strToken.Split(":"c)(2)

                    dgvTokenDevices.Rows.Add(New String() {strTokenEnabled, strTokenType, strTokenID})
                Catch ex As Exception
                    'Token string is in an unsupported format - skipping to the next token
                End Try
            Next
        End If

        chkEnableRemoteSeed.Checked = _user.EnableRemoteSeed
        Try
            ' Reading the seed can throw, and the box then shows a message instead of the seed.
            txtRemoteSeed.Text = _user.GetUserRemoteSeed
        Catch ex As Exception
            txtRemoteSeed.Text = "Unable to access remote seed"
        End Try

        ' The grid now matches the stored user, so nothing is pending.
        _propertyPage.Dirty = False
    End Sub

    Public Sub UpdateData()
        Dim strTmpToken As String
        Dim boolYubiKeyEnabled As Boolean

        ' Commits a cell still being typed, so the loop below reads its value.
        dgvTokenDevices.EndEdit()

        Dim listNewTokenCollection As New List(Of String)
        ' Count - 2 stops before the last row, which is the grid's empty new-row placeholder.
        For intCounter2 = 0 To dgvTokenDevices.Rows.Count - 2
            ' Rows without both a type and an ID are skipped.
            If dgvTokenDevices.Rows(intCounter2).Cells(1).Value IsNot Nothing And dgvTokenDevices.Rows(intCounter2).Cells(1).Value <> String.Empty And dgvTokenDevices.Rows(intCounter2).Cells(2).Value IsNot Nothing And dgvTokenDevices.Rows(intCounter2).Cells(2).Value <> String.Empty Then
                ' Any one enabled YubiKey row is enough to turn YubiKey OTP on for the user below.
                If dgvTokenDevices.Rows(intCounter2).Cells(1).Value = Token.TokenToString(TokenTypes.YubiKey) AndAlso CBool(dgvTokenDevices.Rows(intCounter2).Cells(0).Value) = True Then
                    boolYubiKeyEnabled = True
                End If
                'Fix True/False Cannot be converted to Integer
                strTmpToken = Math.Abs(CInt(CBool(dgvTokenDevices.Rows(intCounter2).Cells(0).Value))).ToString & ":" & CInt(Token.TokenToType(CStr(dgvTokenDevices.Rows(intCounter2).Cells(1).Value))).ToString & ":" & dgvTokenDevices.Rows(intCounter2).Cells(2).Value.ToString.Replace(" ", "")

                ' The stored string is built above. CInt(True) is -1, so Math.Abs makes the flag
                ' 1, and spaces are stripped from the ID, so "ab cd" becomes "1:t:abcd". This
                ' check swaps the first character for 0 and for 1, so rows that differ only in
                ' their enabled flag count as duplicates. The first such row wins.
                If Not (listNewTokenCollection.Contains("0" & strTmpToken.Remove(0, 1)) Or listNewTokenCollection.Contains("1" & strTmpToken.Remove(0, 1))) Then
                    listNewTokenCollection.Add(strTmpToken)
                End If
            End If
        Next


        Try
            ' Replaces the whole token list rather than merging with the old one.
            _user.TokenIDs = listNewTokenCollection.ToArray
            _user.EnableRemoteSeed = chkEnableRemoteSeed.Checked
            If boolYubiKeyEnabled Then
                _user.EnableYubiKeyOtp(False)
            Else
                _user.DisableYubiKeyOtp(False)
            End If
            _user.Save(False)

            ' Runs only after a successful save. It shows the normalized stored values and clears
            ' Dirty.
            RefreshData()
        Catch ex As Exception
            ' On failure the edited rows stay in the grid and Dirty is left unchanged.
            ThreadSafe.MmcMessageBox("An error occurred while saving the user information to the directory." & vbCrLf & ex.Message, MessageBoxIcon.Error, Me)
        End Try
    End Sub
    Private Sub dgvTokenDevices_CellFormatting(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs) Handles dgvTokenDevices.CellFormatting
        Try
            dgvTokenDevices.Rows(e.RowIndex).Cells(0).ToolTipText = "Enable or disable a device for use as a token."
            dgvTokenDevices.Rows(e.RowIndex).Cells(1).ToolTipText = "Select the type of device used as a token."

            ' Sets the ID cell's tooltip and input limit from the row's type. Case Else leaves the
            ' cell as it is. The empty catch swallows failures such as an out-of-range row index.
            Dim cellDeviceID = CType(dgvTokenDevices.Rows(e.RowIndex).Cells(2), DataGridViewTextBoxCell)
            Select Case Token.TokenToType(CStr(dgvTokenDevices.Rows(e.RowIndex).Cells(1).Value))
                Case TokenTypes.WindowsDesktop
                    cellDeviceID.ToolTipText = "Enter the Serial Number or the Device ID of the PC."
                    cellDeviceID.MaxInputLength = 20
                Case TokenTypes.WindowsStore
                    cellDeviceID.ToolTipText = "Enter the Device ID of the computer."
                    cellDeviceID.MaxInputLength = 20
                Case TokenTypes.WindowsPhone
                    cellDeviceID.ToolTipText = "Enter the Device ID of the phone."
                    cellDeviceID.MaxInputLength = 20
                Case TokenTypes.Android
                    cellDeviceID.ToolTipText = "Enter the Device ID."
                    cellDeviceID.MaxInputLength = 20
                Case TokenTypes.BlackBerry
                    cellDeviceID.ToolTipText = "Enter the Device ID."
                    cellDeviceID.MaxInputLength = 20
                Case TokenTypes.AppleMacOS
                    cellDeviceID.ToolTipText = "Enter the Device ID of the Mac."
                    cellDeviceID.MaxInputLength = 20
                Case TokenTypes.AppleiOS
                    cellDeviceID.ToolTipText = "Enter the IMEI number of the phone."
                    cellDeviceID.MaxInputLength = 20
                Case TokenTypes.YubiKey
                    cellDeviceID.ToolTipText = "Insert the YubiKey and press the button."
                    ' YubiKey IDs are limited to 12 characters, unlike the other types' 20.
                    cellDeviceID.MaxInputLength = 12
                Case Else
                End Select

            cellDeviceID = Nothing
        Catch ex As Exception
        End Try
    End Sub
    Private Sub dgvTokenDevices_CellEndEdit(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles dgvTokenDevices.CellEndEdit
        'Verify YubiKey length more than 12 characters (only first 12 are valid)
        'Clean up text field after editing it
        Select Case e.ColumnIndex
            Case 1
                ' Switching a row's type to YubiKey cuts an existing ID to its first 12
                ' characters, because MaxInputLength only limits new typing.
                If dgvTokenDevices.Rows(e.RowIndex).Cells(1).Value = Token.TokenToString(TokenTypes.YubiKey) AndAlso dgvTokenDevices.Rows(e.RowIndex).Cells(2).Value IsNot Nothing AndAlso dgvTokenDevices.Rows(e.RowIndex).Cells(2).Value.ToString.Length > 12 Then
                    dgvTokenDevices.Rows(e.RowIndex).Cells(2).Value = dgvTokenDevices.Rows(e.RowIndex).Cells(2).Value.ToString.Substring(0, 12)
                End If

            Case 2
                ' A YubiKey ID that differs from its lower-case form, meaning it holds any
                ' upper-case letter, is cleared.
                If dgvTokenDevices.Rows(e.RowIndex).Cells(1).Value = Token.TokenToString(TokenTypes.YubiKey) AndAlso dgvTokenDevices.Rows(e.RowIndex).Cells(2).Value IsNot Nothing AndAlso Not (Object.Equals(dgvTokenDevices.Rows(e.RowIndex).Cells(2).Value, dgvTokenDevices.Rows(e.RowIndex).Cells(2).Value.ToLower)) Then
                    dgvTokenDevices.Rows(e.RowIndex).Cells(2).Value = String.Empty
                End If
        End Select

        ' Any finished cell edit marks the page dirty, even if the value did not change.
        _propertyPage.Dirty = True
    End Sub
    Private Sub dgvTokenDevices_UserAddedRow(ByVal sender As Object, ByVal e As DataGridViewRowEventArgs) Handles dgvTokenDevices.UserAddedRow
        _propertyPage.Dirty = True
    End Sub
    Private Sub dgvTokenDevices_UserDeletedRow(ByVal sender As Object, ByVal e As DataGridViewRowEventArgs) Handles dgvTokenDevices.UserDeletedRow
        _propertyPage.Dirty = True
    End Sub
    Private Sub mnuRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDeleteDevice.Click
        Try
            ' Errors are ignored, for example when there is no current row or it is the
            ' uncommitted new row.
            dgvTokenDevices.Rows.Remove(dgvTokenDevices.CurrentRow)
            _propertyPage.Dirty = True
        Catch ex As Exception
        End Try
    End Sub
    Private Sub cmdNewSeed_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNewSeed.Click
        ' Button2 makes No the default answer.
        If ThreadSafe.MmcMessageBox("Are you sure you want to generate a new seed for the user account " & _user.AccountName & "?" & vbCrLf & "All token devices will need to be reconfigured for this user.", MessageBoxIcon.Question, MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button2, "Generate new seed?", Me) = DialogResult.Yes Then
            ' Creates the new seed through the User object straight away, not at UpdateData. The
            ' box then shows the new value.
            _user.GenerateUserSeed(True)
            txtRemoteSeed.Text = _user.GetUserRemoteSeed
            _propertyPage.Dirty = True
        End If
    End Sub
    Private Sub dgvTokenDevices_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles dgvTokenDevices.MouseLeave
        ' Ends any edit in progress when the pointer leaves, which commits the value and raises
        ' CellEndEdit.
        dgvTokenDevices.EndEdit()
    End Sub

    Private Sub chkEnableRemoteSeed_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkEnableRemoteSeed.CheckedChanged
        ' The remote-seed setting is saved only by UpdateData, so toggling it just marks the page
        ' dirty.
        _propertyPage.Dirty = True
    End Sub
End Class
