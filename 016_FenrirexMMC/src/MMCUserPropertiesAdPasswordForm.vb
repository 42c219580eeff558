' A user-control property page for viewing and changing a directory user's AD password settings:
' the randomise-password flag, a manual password reset, an immediate randomisation, and removal of
' the password held in the Server Password Vault. The constructor stores the user, the global
' settings and the parent page. RefreshData copies the user's state into the controls and clears
' the parent's Dirty flag. UpdateData writes the randomise flag back and saves it. Each button
' handler asks for confirmation, acts on the user, then calls RefreshData so the fields and
' buttons match the new state.
Imports Fenrirex.Core

Public Class MMCUserPropertiesAdPasswordForm
    Inherits System.Windows.Forms.UserControl

    Private _propertyPage As FenrirexUserPropertiesAdPassword
    Private _user As User
    Private _globalsettings As GlobalSettings

    Sub New(ByVal parentPropertyPage As FenrirexUserPropertiesAdPassword, ByVal user As User)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _user = user
        ' Global settings are read once here and reused later by the reset handler to choose its
        ' message text.
        _globalsettings = Singleton.Instance().GetGlobalSettings()
        grpServerVaultPassword.Enabled = _globalsettings.PasswordVaultEnabled
        ' A period of zero or less disables the randomise group; a period of 30 gives the label
        ' "Randomise Password every 30 days".
        grbRandomisePassword.Enabled = _globalsettings.RandomiseAdPasswordPeriod > 0
        chkRandomiseAdPassword.Text = "Randomise Password every " & _globalsettings.RandomiseAdPasswordPeriod & " days"
        _propertyPage = parentPropertyPage
    End Sub

    Sub RefreshData()

        ' These two lines overwrite the Enabled values set in the constructor, so after the first
        ' refresh the Psm licence alone decides whether both groups are enabled.
        grpServerVaultPassword.Enabled = Singleton.Instance().GetLicenceManager().HasLicence(LicenceProducts.Psm)
        grbRandomisePassword.Enabled = Singleton.Instance().GetLicenceManager().HasLicence(LicenceProducts.Psm)

        'Fenrirex Tab
        chkRandomiseAdPassword.Checked = _user.RandomiseAdPassword
        ' Randomise Now is usable only while the checkbox is ticked, the same rule the
        ' CheckedChanged handler applies.
        cmdRandomiseNow.Enabled = chkRandomiseAdPassword.Checked

        'Online Password Vault
        If String.IsNullOrEmpty(_user.OnlineVaultAdPassword) Then
            ' Both a null and an empty vault value count as nothing stored, so Remove is disabled.
            lblUserHasAdPassword.Text = "User has AD Password stored in Server Password Vault: No"
            cmdRemove.Enabled = False
        Else
            lblUserHasAdPassword.Text = "User has AD Password stored in Server Password Vault: Yes"
            cmdRemove.Enabled = True
        End If

        ' Reset / Clear Reset Password Field
        txtPassword1.Clear()
        txtPassword2.Clear()
        ' Clearing the text boxes also raises TextChanged, and these lines leave the reset
        ' controls disabled either way.
        txtPassword2.Enabled = False
        cmdResetPassword.Enabled = False
        ' The reset handler later compares this checkbox against the user's current flag.
        chkMustChangePasswordAtNextLogon.Checked = _user.MustChangePasswordAtNextLogonAD

        ' This must come after setting chkRandomiseAdPassword.Checked, because that raises
        ' CheckedChanged, which sets Dirty back to True.
        _propertyPage.Dirty = False

    End Sub

    Public Sub UpdateData()

        Try

            ' The stored flag is compared before it is overwritten, so an event is logged only on
            ' a real change: 1708 when enabling, 1709 when disabling, and nothing if the value is
            ' unchanged.
            If (Not _user.RandomiseAdPassword) And (chkRandomiseAdPassword.Checked) Then
                EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Randomise AD Password has been enabled on the user account {0}.", _user), EventLogEntryType.Information, 1708, _user.AccountSid)
            ElseIf (_user.RandomiseAdPassword) And (Not chkRandomiseAdPassword.Checked) Then
                EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Randomise AD Password has been disabled on the user account {0}.", _user), EventLogEntryType.Information, 1709, _user.AccountSid)
            End If

            _user.RandomiseAdPassword = chkRandomiseAdPassword.Checked
            _user.Save(False)

            _propertyPage.Dirty = False

        Catch ex As Exception

            ' When the save fails, the Dirty reset above is skipped, so the page stays dirty.
            ThreadSafe.MmcMessageBox(String.Format("An error occurred while saving the user information to the directory.{0}{1}", vbNewLine, ex.Message), MessageBoxIcon.Error, Me)

        End Try

    End Sub

#Region " Password Vault Tab "

    Private Sub txtPassword1_txtPassword2_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPassword2.TextChanged, txtPassword1.TextChanged

        'If user entered something in password 1, enable checking of matching passwords
        'And if both entries don't match, disable the reset password button.
        'If both entries match, enable the cmdResetPassword.

        If txtPassword1.TextLength = 0 Then
            txtPassword2.Enabled = False
            cmdResetPassword.Enabled = False
        Else
            txtPassword2.Enabled = True

            ' Case txtPassword2.Text matches when both boxes hold the same text. With "abc" and
            ' "abc" the button is enabled and focused; with "abc" and "ab" it is disabled.
            Select Case txtPassword1.Text
                Case txtPassword2.Text
                    cmdResetPassword.Enabled = True
                    cmdResetPassword.Select()
                Case Else
                    cmdResetPassword.Enabled = False
            End Select

        End If

    End Sub

    Private Sub chkRandomiseAdPassword_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRandomiseAdPassword.CheckedChanged
        cmdRandomiseNow.Enabled = chkRandomiseAdPassword.Checked
        ' Dirty is cleared again only by RefreshData or by a successful UpdateData.
        _propertyPage.Dirty = True
    End Sub

    Private Sub cmdResetPassword_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdResetPassword.Click

        Dim message As String
        Dim resetResult As DialogResult

        'Ask  if the user is sure they want to reset the users password
        If _globalsettings.PasswordVaultEnabled Then
            'Password Vault enabled, include messaging about updating the password vault
            message = "Are you sure you want to reset the user's Active Directory Password?" & vbCrLf & vbCrLf _
                & "Note: This will also update the Server Password Vault."
        Else
            'Password vault not enabled
            message = "Are you sure you want to reset the user's Active Directory Password?"
        End If

        ' Button2 is the default, so pressing Enter answers No and nothing is reset.
        resetResult = ThreadSafe.MmcMessageBox(message, _
            MessageBoxIcon.Question, _
            MessageBoxButtons.YesNo, _
            MessageBoxDefaultButton.Button2, _
            "Reset Password", _
            Me)

        'Determine the result
        If resetResult = Windows.Forms.DialogResult.Yes Then

            Try
                'Update the ADPassword and Password Vault
                _user.ResetAdPassword(txtPassword1.Text, True, True)

                'Check to see if the "User must change password at next logon" has changed and if so, save it to AD
                If _user.MustChangePasswordAtNextLogonAD <> chkMustChangePasswordAtNextLogon.Checked Then
                    ' The logon flag is saved only when it differs from the user's current value,
                    ' so an unchanged flag causes no extra save.
                    _user.MustChangePasswordAtNextLogonAD = chkMustChangePasswordAtNextLogon.Checked
                    _user.Save(False)
                End If

                ' Reset / Clear Reset Password Field
                RefreshData()

                ' The success wording depends only on the global vault setting, not on the result
                ' of the reset call.
                If _globalsettings.PasswordVaultEnabled Then
                    ThreadSafe.MmcMessageBox("The user's password has been reset in Active Directory and updated in the Server Password Vault.", MessageBoxIcon.Information, "Reset Password", Me)
                Else
                    ThreadSafe.MmcMessageBox("The user's password has been reset in Active Directory.", MessageBoxIcon.Information, "Reset Password", Me)
                End If

            Catch ex As Exception

                ' RefreshData is not reached on failure, so the typed passwords stay in the boxes
                ' for another attempt.
                ThreadSafe.MmcMessageBox("Unable to reset the user's password. " & ex.Message, MessageBoxIcon.Warning, "Reset Password", Me)

            End Try

        End If

    End Sub

    Private Sub cmdRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRemove.Click

        Dim resetResult As DialogResult

        resetResult = ThreadSafe.MmcMessageBox("Are you sure you want to remove the user's password from the Server Password Vault?" _
            & vbCrLf & vbCrLf & "Note: This operation cannot be reversed and the user will need to re-enter their password at next logon.", _
            MessageBoxIcon.Question, _
            MessageBoxButtons.YesNo, _
            MessageBoxDefaultButton.Button2, _
            "Remove Password", _
            Me)

        If resetResult = Windows.Forms.DialogResult.Yes Then
            ' Storing an empty string clears the vault entry. The refresh that follows then shows
            ' "No" and disables Remove.
            _user.SetOnlineVaultAdPassword(String.Empty, False)
            ' Reset / Clear Reset Password Field
            RefreshData()
        End If

    End Sub

    Private Sub cmdRandomiseNow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRandomiseNow.Click

        Dim resetResult As DialogResult

        resetResult = ThreadSafe.MmcMessageBox("Are you sure you want to randomise the user's Active Directory Password?" _
            & vbCrLf & vbCrLf & "Note: This will also update the Server Password Vault.", _
            MessageBoxIcon.Question, _
            MessageBoxButtons.YesNo, _
            MessageBoxDefaultButton.Button2, _
            "Randomise Password", _
            Me)

        If resetResult = Windows.Forms.DialogResult.Yes Then
            Try
                ' A newly generated random password goes through the same ResetAdPassword call and
                ' flags as a manual reset, but this code never shows it to anyone.
                _user.ResetAdPassword(SymmetricCrypto.CreateRandomPassword(), True, True)
                ' Reset / Clear Reset Password Field
                RefreshData()
                ThreadSafe.MmcMessageBox("The user's password has been randomised in Active Directory and updated in the Server Password Vault.", MessageBoxIcon.Information, "Randomise Password", Me)
            Catch ex As Exception
                ' On failure, RefreshData is skipped and the controls keep their current state.
                ThreadSafe.MmcMessageBox("Unable to randomise the user's password. " & ex.Message, MessageBoxIcon.Warning, "Randomise Password", Me)
            End Try
        End If

    End Sub

#End Region


End Class
