' A Windows Forms panel that shows and edits the PIN and password settings held in a shared
' GlobalSettings object for its owning property page. RefreshData sets control ranges, loads the
' stored values with fallbacks and then clears the page's Dirty flag. Each control's change
' handler sets Dirty again. UpdateData copies the control values back and saves them.
Imports Fenrirex.Core
Public Class MMCSettingsPropertiesPinPassForm
    Dim _globalSettings As Fenrirex.Core.GlobalSettings
    Dim _propertyPage As FenrirexSettingsPropertiesPinPass

    Public Sub New(ByVal parentPropertyPage As FenrirexSettingsPropertiesPinPass, ByVal globalsettings As Fenrirex.Core.GlobalSettings)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _globalSettings = globalsettings

        _propertyPage = parentPropertyPage
    End Sub

    Public Sub RefreshData()
        ' Ranges are set before any Value is assigned, so each stored value is checked against
        ' these limits.
        nudPinPassMinLength.Minimum = 6
        nudPinPassMinLength.Maximum = 8

        nudPINMinLength.Minimum = 4
        nudPINMinLength.Maximum = 100

        txtPinPassMessagePrefix.MaxLength = 140

        chkRequirePIN.Checked = _globalSettings.PinPassPINEnforced
        Try
            ' A NumericUpDown rejects a value outside its range, so a stored 10 would land here
            ' and 6 is shown instead.
            nudPinPassMinLength.Value = _globalSettings.PinPassMinLength
        Catch ex As Exception
            nudPinPassMinLength.Value = 6
        End Try

        Try
            nudPINMinLength.Value = _globalSettings.PinPassPINMinLength
        Catch ex As Exception
            nudPINMinLength.Value = 4
        End Try

        Try
            ' An index outside the combo's items is ignored, which leaves the current selection
            ' unchanged.
            cmbPINPosition.SelectedIndex = _globalSettings.PinPassPINPosition
        Catch ex As Exception

        End Try

        Try
            txtPinPassMessagePrefix.Text = _globalSettings.PinPassMessagePrefix
        Catch ex As Exception

        End Try

        ' Loading the controls fires their change handlers, which mark the page dirty, so the flag
        ' is reset last so that a fresh load does not count as an edit.
        _propertyPage.Dirty = False
    End Sub


    Public Sub UpdateData()
        _globalSettings.PinPassMinLength = nudPinPassMinLength.Value
        _globalSettings.PinPassPINMinLength = nudPINMinLength.Value
        _globalSettings.PinPassPINPosition = cmbPINPosition.SelectedIndex
        _globalSettings.PinPassPINEnforced = chkRequirePIN.Checked

        _globalSettings.PinPassMessagePrefix = txtPinPassMessagePrefix.Text

        Try
            _globalSettings.Save()
            ' Dirty is cleared only after Save succeeds. On failure it stays set, so the edits
            ' still count as uncommitted.
            _propertyPage.Dirty = False
        Catch ex As Exception
            ThreadSafe.MmcMessageBox("An error occurred committing the changes." & vbNewLine & ex.Message, MessageBoxIcon.Error, Me)
            Exit Sub
        End Try
    End Sub

    Private Sub nudPinPassMinLength_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudPinPassMinLength.ValueChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub nudPINMinLength_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudPINMinLength.ValueChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub cmbPINPosition_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPINPosition.SelectedIndexChanged
        _propertyPage.Dirty = True
        ' Only indices 0 and 2 carry a note or warning. Any other selection clears the tooltip.
        Select Case cmbPINPosition.SelectedIndex
            Case 0
                tipPINPosition.ToolTipTitle = "Note:"
                tipPINPosition.SetToolTip(cmbPINPosition, "When using AD passwords as PIN on a user account the" & vbNewLine & "'Middle' position is not considered as part of 'Any'.")
            Case 2
                tipPINPosition.ToolTipTitle = "Warning:"
                tipPINPosition.SetToolTip(cmbPINPosition, "When using AD passwords as PIN on a user account the" & vbNewLine & "'Middle' position cannot be used and authentication will fail.")
            Case Else
                tipPINPosition.SetToolTip(cmbPINPosition, "")
        End Select

    End Sub

    Private Sub chkEnforcePIN_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRequirePIN.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub txtPinPassMessagePrefix_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPinPassMessagePrefix.TextChanged
        _propertyPage.Dirty = True
    End Sub
End Class
