' Edits the SMTP delivery settings held in a shared GlobalSettings object on behalf of a parent
' property page. RefreshData copies the settings into the controls and clears the page's Dirty
' flag. Any later edit sets Dirty and disables the test-email button. UpdateData writes the
' controls back, saves, clears Dirty and re-enables the button only if the save succeeds. As a
' result, the test button is usable only while the shown values match what was last loaded or
' saved.
Imports System.ComponentModel

Partial Public Class MMCSettingsPropertiesSMTPDeliveryForm
    ''' <summary>
    ''' Parent page whose Dirty flag every change handler and both general routines set or clear.
    ''' </summary>
    Private _propertyPage As FenrirexSettingsPropertiesSMTPDelivery
    ''' <summary>
    ''' Shared settings object: RefreshData reads it, and UpdateData writes it and calls Save.
    ''' </summary>
    Private _globalSettings As Core.GlobalSettings
    ''' <summary>
    ''' Set by TextChanged and consumed by Validated, so an edit that never marked the page dirty
    ''' still does so once focus leaves.
    ''' </summary>
    Private _SMTPfromAddressChanged As Boolean

    Public Sub New(ByVal parentPropertyPage As FenrirexSettingsPropertiesSMTPDelivery, ByVal globalsettings As Core.GlobalSettings)
        Me.InitializeComponent()

        _globalSettings = globalsettings
        _propertyPage = parentPropertyPage

    End Sub

#Region " General routines "

    Public Sub RefreshData()
        'Set default values
        nudSMTPPort1.Minimum = 0
        nudSMTPPort1.Maximum = 65535
        nudSMTPPort2.Minimum = 0
        nudSMTPPort2.Maximum = 65535

        'Display existing values
        txtSMTPServer1.Text = _globalSettings.SMTPServer1
        ' The stored port is converted with CType; a value that is not numeric, or that lies above
        ' 65535, throws here.
        nudSMTPPort1.Value = CType(_globalSettings.SMTPPort1, Integer)
        txtSMTPServer2.Text = _globalSettings.SMTPServer2
        nudSMTPPort2.Value = CType(_globalSettings.SMTPPort2, Integer)

        txtSMTPFromAddress.Text = _globalSettings.SMTPFromAddress

        chkSMTPEnableSSL.Checked = _globalSettings.SMTPEnableSSL

        'Radio button(s)
        If _globalSettings.SMTPUseWindowsCredentials Then
            radSMTPAuthWindows.Checked = True
            _globalSettings.SMTPUsername = ""
            _globalSettings.SMTPPassword = ""
        Else
            ' A username that is Nothing or empty selects Anonymous; only a non-empty username
            ' selects explicit credentials and fills both boxes.
            If Not _globalSettings.SMTPUsername Is Nothing Then
                If _globalSettings.SMTPUsername.Length > 0 Then
                    radSMTPCredentials.Checked = True
                    txtSMTPUsername.Text = _globalSettings.SMTPUsername
                    txtSMTPPassword.Text = _globalSettings.SMTPPassword
                Else
                    radSMTPAuthAnonymous.Checked = True
                    txtSMTPUsername.Text = ""
                    txtSMTPPassword.Text = ""
                End If
            Else
                radSMTPAuthAnonymous.Checked = True
                txtSMTPUsername.Text = ""
                txtSMTPPassword.Text = ""
            End If
        End If

        ' Assigning the from-address text above raised TextChanged, which set this flag, so it is
        ' reset after loading.
        _SMTPfromAddressChanged = False
        cmdSendTestEmail.Enabled = True

        'Indicate that the form is in a "non-dirty" state
        _propertyPage.Dirty = False

        ' For example, a stored port of 0 becomes 25; this raises ValueChanged, which marks the
        ' page dirty again and disables the test button.
        If nudSMTPPort1.Value = 0 Then
            nudSMTPPort1.Value = 25
        End If
        If nudSMTPPort2.Value = 0 Then
            nudSMTPPort2.Value = 25
        End If
        ' The minimum is raised to 1 only after the defaults are applied, so the user can no
        ' longer pick port 0.
        nudSMTPPort1.Minimum = 1
        nudSMTPPort2.Minimum = 1

    End Sub

    Public Sub UpdateData()
        'Commit the new changes
        _globalSettings.SMTPServer1 = txtSMTPServer1.Text
        ' Ports are stored as strings, so 587 is saved as "587", which RefreshData converts back
        ' with CType.
        _globalSettings.SMTPPort1 = nudSMTPPort1.Value.ToString
        _globalSettings.SMTPServer2 = txtSMTPServer2.Text
        _globalSettings.SMTPPort2 = nudSMTPPort2.Value.ToString

        'Note: Do not check e-mail address formatting here; throw an exception on the .SMTPFromAddress property
        Try
            ' The setter does its own format checks; if it throws, the message is shown, but the
            ' remaining fields are still written and Save still runs.
            _globalSettings.SMTPFromAddress = txtSMTPFromAddress.Text
        Catch ex As Exception
            ThreadSafe.MmcMessageBox("There was a problem setting the SMTP from addreess." & vbCrLf & ex.Message, MessageBoxIcon.Exclamation, CType(Me, Control))
        End Try

        _globalSettings.SMTPEnableSSL = chkSMTPEnableSSL.Checked

        ' Anonymous and Windows both blank the stored credentials and differ only in the
        ' SMTPUseWindowsCredentials flag.
        If radSMTPAuthAnonymous.Checked Then
            _globalSettings.SMTPUseWindowsCredentials = False
            _globalSettings.SMTPUsername = ""
            _globalSettings.SMTPPassword = ""
        ElseIf radSMTPAuthWindows.Checked Then
            _globalSettings.SMTPUseWindowsCredentials = True
            _globalSettings.SMTPUsername = ""
            _globalSettings.SMTPPassword = ""
        ElseIf radSMTPCredentials.Checked Then
            _globalSettings.SMTPUseWindowsCredentials = False
            _globalSettings.SMTPUsername = txtSMTPUsername.Text
            _globalSettings.SMTPPassword = txtSMTPPassword.Text
        End If

        ' On failure, Dirty stays True and the test button stays disabled, because these steps are
        ' skipped.
        Try
            'Update globalsettings container
            _globalSettings.Save()

            cmdSendTestEmail.Enabled = True

            'Indicate that the form is in a "non-dirty" state
            _propertyPage.Dirty = False
        Catch ex As Exception
            ThreadSafe.MmcMessageBox("An error occurred committing the changes." & vbCrLf & ex.Message, MessageBoxIcon.Error, CType(Me, Control))
        End Try

    End Sub

#End Region

#Region " TextBox/ComboBox control events "

#Region " SMTP control events "

    ''' <summary>
    ''' Every change handler below follows the same pattern: it disables the test button until the
    ''' next successful UpdateData and marks the page dirty.
    ''' </summary>
    Private Sub nudSMTPPort1_ValueChanged(sender As Object, e As EventArgs) Handles nudSMTPPort1.ValueChanged
        cmdSendTestEmail.Enabled = False
        _propertyPage.Dirty = True
    End Sub

    Private Sub txtSMTPServer1_TextChanged(sender As Object, e As EventArgs) Handles txtSMTPServer1.TextChanged
        cmdSendTestEmail.Enabled = False
        _propertyPage.Dirty = True
    End Sub

    Private Sub txtSMTPServer2_TextChanged(sender As Object, e As EventArgs) Handles txtSMTPServer2.TextChanged
        cmdSendTestEmail.Enabled = False
        _propertyPage.Dirty = True
    End Sub

    Private Sub nudSMTPPort2_ValueChanged(sender As Object, e As EventArgs) Handles nudSMTPPort2.ValueChanged
        cmdSendTestEmail.Enabled = False
        _propertyPage.Dirty = True
    End Sub

    Private Sub txtSMTPFromAddress_TextChanged(sender As Object, e As EventArgs) Handles txtSMTPFromAddress.TextChanged
        'Set a flag variable that the data was modified
        _SMTPfromAddressChanged = True

        ' Only a non-empty, well-formed address marks the page dirty at once; an empty or
        ' malformed entry waits for Validated.
        If txtSMTPFromAddress.TextLength > 0 AndAlso Core.User.IsEmailAddressFormat(txtSMTPFromAddress.Text) Then
            cmdSendTestEmail.Enabled = False
            _propertyPage.Dirty = True
        End If
    End Sub

    Private Sub txtSMTPFromAddress_Validated(sender As Object, e As EventArgs) Handles txtSMTPFromAddress.Validated
        ' Removes any error icon left by a cancelled Validating.
        erpProvider.SetError(txtSMTPFromAddress, "")

        'Reset validating flag
        If _SMTPfromAddressChanged Then
            _SMTPfromAddressChanged = False
            cmdSendTestEmail.Enabled = False
            _propertyPage.Dirty = True
        End If

    End Sub

    Private Sub txtSMTPFromAddress_Validating(sender As Object, e As CancelEventArgs) Handles txtSMTPFromAddress.Validating
        ' An empty value is allowed, but a non-empty malformed value cancels validation, keeps
        ' focus in the box and selects its text for retyping.
        If txtSMTPFromAddress.TextLength > 0 AndAlso Core.User.IsEmailAddressFormat(txtSMTPFromAddress.Text) = False Then
            e.Cancel = True
            txtSMTPFromAddress.Select(0, txtSMTPFromAddress.TextLength)
            erpProvider.SetError(txtSMTPFromAddress, "Please enter a valid email address")
        End If
    End Sub

    Private Sub cmdSendTestEmail_Click(sender As Object, e As EventArgs) Handles cmdSendTestEmail.Click
        ' Cancel returns an empty string, which aborts the send.
        Dim SendTo As String = InputBox("Enter the address to send the test email message to:", "Fenrirex SMTP Test")
        ' The entered address is not checked for format here; a malformed address surfaces as an
        ' exception from SendMessage.
        If String.IsNullOrEmpty(SendTo) Then
            Exit Sub
        End If

        Try
            ' Attempt to send a test message
            With New Core.Message
                ' Any exception from building or sending the message skips the success box and is
                ' reported by the Catch below.
                .DeliveryMethod = Core.DeliveryMethods.Email
                .SendTo = SendTo
                .Subject = "Fenrirex SMTP test message"
                .Body = "Fenrirex SMTP Email test message sent to " & SendTo & "."
                .SendMessage()
                .Clear()
            End With

            ThreadSafe.MmcMessageBox("Email message sent to " & SendTo, MessageBoxIcon.Information, "Fenrirex SMTP Test", CType(Me, Control))
        Catch ex As Exception
            ThreadSafe.MmcMessageBox("Email message could not be be sent. " & ex.Message, MessageBoxIcon.Error, "Fenrirex SMTP Test", CType(Me, Control))
        End Try

    End Sub

    Private Sub radSMTPAuthAnonymous_radSMTPAuthWindows_radSMTPCredentials_CheckedChanged(sender As Object, e As EventArgs) Handles radSMTPCredentials.CheckedChanged, radSMTPAuthAnonymous.CheckedChanged, radSMTPAuthWindows.CheckedChanged
        ' Runs for each of the three radio buttons, so a single switch fires it twice, once for
        ' the unchecked button and once for the checked one; the credentials group is enabled only
        ' for explicit credentials.
        grpSMTPCredentials.Enabled = radSMTPCredentials.Checked

        If radSMTPAuthWindows.Checked Then
            ' The tooltip is shown only while Windows authentication is selected and is cleared
            ' for the other options.
            tipWindowsIntegrated.SetToolTip(radSMTPAuthWindows, "Note: The ""Send Test Email"" button will use " & vbCrLf & "the credentials used to start the MMC, " & vbCrLf & "not the Computer account credentials.")
        Else
            tipWindowsIntegrated.SetToolTip(radSMTPAuthWindows, String.Empty)
        End If

        cmdSendTestEmail.Enabled = False
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkSMTPEnableSSL_CheckedChanged(sender As Object, e As EventArgs) Handles chkSMTPEnableSSL.CheckedChanged
        cmdSendTestEmail.Enabled = False
        _propertyPage.Dirty = True
    End Sub

    Private Sub txtSMTPUsername_TextChanged(sender As Object, e As EventArgs) Handles txtSMTPUsername.TextChanged
        cmdSendTestEmail.Enabled = False
        _propertyPage.Dirty = True
    End Sub

    Private Sub txtSMTPPassword_TextChanged(sender As Object, e As EventArgs) Handles txtSMTPPassword.TextChanged
        cmdSendTestEmail.Enabled = False
        _propertyPage.Dirty = True
    End Sub

#End Region

#End Region

End Class
