''' <summary>
''' Edits a directory user's general account properties on a property page and keeps that page's
''' Dirty flag in step with the controls. The constructor makes the name, UPN and mail fields
''' editable only for external users and decides whether mail is shown as a text box or as a list of
''' addresses. RefreshData copies the user's values into the controls and then clears Dirty, because
''' filling the controls fires the change handlers that set it. UpdateData writes the controls back
''' to the user, saves, and clears Dirty only if the save succeeds. Each change handler marks the
''' page dirty, so _propertyPage must be assigned before any control value changes.
''' </summary>
Public Class MMCUserPropertiesGeneralForm

    Private _propertyPage As FenrirexUserPropertiesGeneral
    Private _user As Core.User

    Public Sub New(ByVal parentPropertyPage As FenrirexUserPropertiesGeneral, ByVal user As Core.User)
        InitializeComponent()

        _user = user

        ' Identity fields are read-only for non-external users, and UpdateData writes them back
        ' only for external users.
        txtUPN.ReadOnly = Not _user.ExternalUser
        txtFirstName.ReadOnly = Not _user.ExternalUser
        txtLastName.ReadOnly = Not _user.ExternalUser
        txtMailAddress.ReadOnly = Not _user.ExternalUser

        ' With a secondary address, the combo box lists both addresses for display. UpdateData
        ' still reads only the hidden text box, so neither address can be changed through the
        ' combo box.
        If String.IsNullOrEmpty(_user.MailAddress2) Then
            txtMailAddress.Visible = True
            cmbMailAddress.Visible = False
        Else
            txtMailAddress.Visible = False
            cmbMailAddress.Visible = True
        End If

        _propertyPage = parentPropertyPage
    End Sub

    Public Sub RefreshData()

        lblAccountName.Text = _user.AccountName

        ' Each field has its own Try, so a failing getter leaves only that control unfilled and
        ' the rest still load.
        Try
            txtFirstName.Text = _user.FirstName
        Catch ex As Exception

        End Try

        Try
            txtLastName.Text = _user.LastName
        Catch ex As Exception

        End Try

        Try
            txtDescription.Text = _user.Description
        Catch ex As Exception

        End Try

        Try
            txtMobileNumber.Text = _user.MobileNumber
        Catch ex As Exception

        End Try

        Try
            txtMailAddress.Text = _user.MailAddress
        Catch ex As Exception

        End Try

        Try
            cmbMailAddress.Items.Clear()
            ' The primary address is added first, so SelectedIndex 0 shows it. For example, a
            ' primary and a secondary address give two items, and the second is labelled
            ' "(Secondary)".
            cmbMailAddress.Items.Add(String.Format("{0}", _user.MailAddress))

            If Not String.IsNullOrEmpty(_user.MailAddress2) Then
                cmbMailAddress.Items.Add(String.Format("{0} (Secondary)", _user.MailAddress2))
            End If

            cmbMailAddress.SelectedIndex = 0
        Catch ex As Exception

        End Try

        Try
            txtUPN.Text = _user.UPN
        Catch ex As Exception

        End Try



        ' When the global settings require a private mobile, a user already marked private cannot
        ' be unticked because the box is disabled. Otherwise the box is editable for everyone
        ' except external users.
        If Core.Singleton.Instance.GetGlobalSettings.RequirePrivateMobile Then
            If _user.MobilePrivate Then
                chkMobilePrivate.Checked = True
                chkMobilePrivate.Enabled = False
            Else
                chkMobilePrivate.Checked = False
                chkMobilePrivate.Enabled = True
            End If
        Else
            chkMobilePrivate.Checked = _user.MobilePrivate
            chkMobilePrivate.Enabled = Not _user.ExternalUser
        End If

        chkAccountDisabled.Checked = Not _user.Enabled

        ' The lockout box is enabled only while the user is locked out, so an administrator can
        ' clear a lockout but never set one.
        If _user.IsLockedOut Then
            chkAccountLockedOut.Enabled = True
            chkAccountLockedOut.Checked = True
        Else
            chkAccountLockedOut.Enabled = False
            chkAccountLockedOut.Checked = False
        End If

        ' This date must match the one UpdateData writes when "always" is ticked, otherwise an
        ' unlimited account would reload with a fixed end date.
        If _user.ValidTo = #12/31/9998# Then
            dtpValidTo.Enabled = False
            chkValidToAlways.Checked = True
        Else
            dtpValidTo.Enabled = True

            ' DateTimePicker rejects values outside its MinDate and MaxDate. In that case the
            ' error is ignored and the picker keeps its previous value.
            Try
                dtpValidTo.Value = _user.ValidTo
            Catch ex As Exception

            End Try

            chkValidToAlways.Checked = False
        End If

        ' This date must likewise match the value written back for "valid from always".
        If _user.ValidFrom = #1/1/1753# Then
            dtpValidFrom.Enabled = False
            chkValidFromAlways.Checked = True
        Else
            dtpValidFrom.Enabled = True

            Try
                dtpValidFrom.Value = _user.ValidFrom
            Catch ex As Exception

            End Try

            chkValidFromAlways.Checked = False
        End If

        If Not chkAccountLockedOut.Checked Then
            chkAccountLockedOut.Enabled = False
        End If

        ' Setting the controls above raised their change events, so a freshly loaded page would
        ' otherwise appear modified.
        _propertyPage.Dirty = False

    End Sub

    Public Sub UpdateData()
        Try

            If _user.ExternalUser Then
                _user.FirstName = txtFirstName.Text
                _user.LastName = txtLastName.Text
                _user.UPN = txtUPN.Text
                _user.MailAddress = txtMailAddress.Text
            End If

            _user.Description = txtDescription.Text
            _user.MobileNumber = txtMobileNumber.Text
            _user.MobilePrivate = chkMobilePrivate.Checked
            _user.Enabled = Not chkAccountDisabled.Checked

            ' Unticking the box on a locked-out user clears BadLogins. The box is then disabled so
            ' it cannot be ticked again before the next refresh.
            If _user.IsLockedOut And Not chkAccountLockedOut.Checked Then
                _user.BadLogins = Nothing
                chkAccountLockedOut.Enabled = False
            End If

            ' The picker's value is used only when "always" is unticked, and any date it still
            ' holds is ignored otherwise.
            If chkValidToAlways.Checked Then
                _user.ValidTo = #12/31/9998#
            Else
                _user.ValidTo = dtpValidTo.Value
            End If

            If chkValidFromAlways.Checked Then
                _user.ValidFrom = #1/1/1753#
            Else
                _user.ValidFrom = dtpValidFrom.Value
            End If

            ' If the save throws, Dirty stays set and the error message is shown. Property values
            ' already assigned above remain on the user object.
            _user.Save(False)

            _propertyPage.Dirty = False

        Catch ex As Exception
            ThreadSafe.MmcMessageBox("An error occurred while saving the user information to the directory." & vbCrLf & ex.Message, MessageBoxIcon.Error, Me)
        End Try

    End Sub

#Region "Raise Dirty"

    Private Sub txtFirstName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtFirstName.TextChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub txtLastName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtLastName.TextChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub txtDescription_TextChanged(sender As Object, e As EventArgs) Handles txtDescription.TextChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub txtUPN_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtUPN.TextChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub txtMobileNumber_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMobileNumber.TextChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkMobilePrivate_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkMobilePrivate.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkAccountDisabled_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAccountDisabled.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkAccountLockedOut_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAccountLockedOut.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkValidFromAlways_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkValidFromAlways.CheckedChanged
        _propertyPage.Dirty = True
        ' The picker stays disabled while "always" is ticked, matching the state RefreshData sets
        ' up.
        dtpValidFrom.Enabled = Not chkValidFromAlways.Checked
    End Sub

    Private Sub chkValidToAlways_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkValidToAlways.CheckedChanged
        _propertyPage.Dirty = True
        dtpValidTo.Enabled = Not chkValidToAlways.Checked
    End Sub

    Private Sub dtpValidFrom_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtpValidFrom.ValueChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub dtpValidTo_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtpValidTo.ValueChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub txtMailAddress_TextChanged(sender As Object, e As EventArgs) Handles txtMailAddress.TextChanged
        _propertyPage.Dirty = True
    End Sub


#End Region
End Class
