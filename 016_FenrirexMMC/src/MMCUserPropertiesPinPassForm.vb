' Shows one user's PinPass settings in a form hosted by a property page, and writes them back to
' that user. RefreshData sets the spinner ranges, loads the stored values into the controls, sets
' which controls are enabled, and then clears the page's Dirty flag. The change handlers keep
' those enabled states in step and set Dirty, while UpdateData copies the controls back into _user
' and saves. The PIN-on option and the reset button both go through the same PIN prompt. All
' handlers share _user, _globalSettings and the Dirty flag of _propertyPage.
Imports Fenrirex.Core
Public Class MMCUserPropertiesPinPassForm

    ''' <summary>
    ''' Owning property page; every change handler sets its Dirty flag, and RefreshData and a
    ''' successful UpdateData clear it.
    ''' </summary>
    Private _propertyPage As FenrirexUserPropertiesPinPass
    Private _user As Fenrirex.Core.User
    ''' <summary>
    ''' Read once in the constructor; supplies PIN enforcement, the minimum PIN length and the
    ''' real-time token lifespan.
    ''' </summary>
    Private _globalSettings As GlobalSettings

    Public Sub New(parentPropertyPage As FenrirexUserPropertiesPinPass, user As Fenrirex.Core.User)
        MyBase.New()

        InitializeComponent()

        _globalSettings = Singleton.Instance().GetGlobalSettings()

        _user = user
        _propertyPage = parentPropertyPage
    End Sub

    Sub RefreshData()

        ' Ranges are set before values are loaded, because NumericUpDown.Value throws when given a
        ' value outside Minimum..Maximum; the Try blocks below rely on that, e.g. a stored code
        ' length of 4 throws and falls back to 6.
        nudCodeLength.Minimum = 6
        nudCodeLength.Maximum = 8
        nudTokensPerMessage.Minimum = 1
        nudTokensPerMessage.Maximum = 10
        nudTokenLifespan.Minimum = 1
        nudTokenLifespan.Maximum = 45

        'Value initialization
        chkPinPassEnabled.Checked = _user.PinPassEnabled()

        ' The AD-password flag wins over a stored PIN; otherwise an empty PIN means the PIN is
        ' off.
        If _user.PinPassPINisADpassword Then
            radPinPassPINisADpassword.Checked = True
        ElseIf String.IsNullOrEmpty(_user.PinPassPIN) Then
            radPinPassPINoff.Checked = True
        Else
            radPinPassPINon.Checked = True
        End If

        chkUserMustChangePIN.Checked = _user.PinPassPINMustChange
        ' A stored delivery value past the end of the list becomes -1 (nothing selected), which
        ' the window-state step below replaces with the first item.
        cmbDelivery.SelectedIndex = If(_user.PinPassDelivery < cmbDelivery.Items.Count, _user.PinPassDelivery, -1)

        Try
            nudCodeLength.Value = _user.PinPassOTPLength
        Catch e As Exception
            nudCodeLength.Value = 6
        End Try
        ' Queue type is stored 1-based and the combo is 0-based (stored 2 gives index 1), and
        ' UpdateData adds the 1 back. Setting it fires cmbQueueType_SelectedIndexChanged, which
        ' resets both token spinners, so the stored token values must be loaded after this line.
        cmbQueueType.SelectedIndex = _user.PinPassQueueType - 1
        Try
            nudTokensPerMessage.Value = _user.PinPassTokensPerMessage
        Catch e As Exception
            nudTokensPerMessage.Value = 1
        End Try
        Try
            nudTokenLifespan.Value = _user.PinPassTokenLifespan
        Catch e As Exception
            nudTokenLifespan.Value = 1
        End Try

        'Window State
        If String.IsNullOrEmpty(cmbDelivery.Text) Then cmbDelivery.Text = cmbDelivery.Items(0)
        If String.IsNullOrEmpty(cmbQueueType.Text) Then cmbQueueType.Text = cmbQueueType.Items(0)

        'Field states
        cmdResetPIN.Enabled = chkPinPassEnabled.Enabled And chkPinPassEnabled.Checked And radPinPassPINon.Checked
        ' Queue type only matters for a delivery method past the first item.
        cmbQueueType.Enabled = cmbDelivery.SelectedIndex > 0
        radPinPassPINisADpassword.Visible = Not _user.ExternalUser
        radPinPassPINisADpassword.Enabled = Not _user.ExternalUser
        ' Enabled states depend on whether PinPass is on; the handlers below repeat the same
        ' rules.
        If chkPinPassEnabled.Enabled And chkPinPassEnabled.Checked Then
            ' When the global settings enforce a PIN, the PIN-off option cannot be chosen.
            radPinPassPINoff.Enabled = Not _globalSettings.PinPassPINEnforced
            If radPinPassPINon.Checked Then
                chkUserMustChangePIN.Enabled = True
            Else
                chkUserMustChangePIN.Enabled = False
                chkUserMustChangePIN.Checked = False
            End If
            cmbDelivery.Enabled = True
            nudCodeLength.Enabled = True
            cmbQueueType.Enabled = cmbDelivery.SelectedIndex > 0
            ' Token lifespan and tokens-per-message can only be edited for queue index 1 with a
            ' delivery method past the first item.
            nudTokenLifespan.Enabled = chkPinPassEnabled.Checked And cmbQueueType.SelectedIndex = 1 And cmbDelivery.SelectedIndex > 0
            nudTokensPerMessage.Enabled = chkPinPassEnabled.Checked And cmbQueueType.SelectedIndex = 1 And cmbDelivery.SelectedIndex > 0
        Else
            radPinPassPINon.Enabled = False
            radPinPassPINoff.Enabled = False
            radPinPassPINisADpassword.Enabled = False
            chkUserMustChangePIN.Enabled = False
            cmbDelivery.Enabled = False
            nudCodeLength.Enabled = False
            cmbQueueType.Enabled = False
            nudTokenLifespan.Enabled = False
            nudTokensPerMessage.Enabled = False
        End If
        ' Loading values above fires the change handlers, which set Dirty, so it is cleared last
        ' so that a fresh load does not look like an edit.
        _propertyPage.Dirty = False
    End Sub

    Sub UpdateData()

        Try
            If chkPinPassEnabled.Checked Then
                _user.EnablePinPass(False)
            Else
                _user.DisablePinPass(False)
            End If
            _user.PinPassPINisADpassword = radPinPassPINisADpassword.Checked
            ' Must-change is stored only while its checkbox is enabled, which is only the case
            ' when the PIN is on.
            _user.PinPassPINMustChange = chkUserMustChangePIN.Checked And chkUserMustChangePIN.Enabled
            _user.PinPassDelivery = cmbDelivery.SelectedIndex
            _user.PinPassOTPLength = nudCodeLength.Value
            _user.PinPassQueueType = cmbQueueType.SelectedIndex + 1
            _user.PinPassTokensPerMessage = nudTokensPerMessage.Value
            _user.PinPassTokenLifespan = nudTokenLifespan.Value
            ' Choosing PIN-off clears the stored PIN before the save.
            If radPinPassPINoff.Checked Then _user.SetPinPassPIN("", False)
            ' Dirty is cleared only once Save succeeds; if it throws, the error is shown and the
            ' page stays dirty.
            _user.Save(False)
            _propertyPage.Dirty = False
        Catch e As Exception
            ThreadSafe.MmcMessageBox("An error occurred while saving the user information to the directory." & vbNewLine & e.Message, MessageBoxIcon.Error, Me)
        End Try
    End Sub

    Private Sub chkPinPassEnabled_CheckedChanged(sender As Object, e As EventArgs) Handles chkPinPassEnabled.CheckedChanged
        ' Applies the same enable rules as RefreshData, using the new checkbox state.
        chkUserMustChangePIN.Enabled = chkPinPassEnabled.Checked AndAlso radPinPassPINon.Checked
        radPinPassPINon.Enabled = chkPinPassEnabled.Checked
        radPinPassPINoff.Enabled = Not _globalSettings.PinPassPINEnforced And chkPinPassEnabled.Checked
        radPinPassPINisADpassword.Enabled = chkPinPassEnabled.Checked
        cmdResetPIN.Enabled = chkPinPassEnabled.Checked And radPinPassPINon.Checked
        cmbDelivery.Enabled = chkPinPassEnabled.Checked
        cmbQueueType.Enabled = chkPinPassEnabled.Checked And cmbDelivery.SelectedIndex > 0
        nudTokenLifespan.Enabled = chkPinPassEnabled.Checked And cmbQueueType.SelectedIndex = 1 And cmbDelivery.SelectedIndex > 0
        nudTokensPerMessage.Enabled = chkPinPassEnabled.Checked And cmbQueueType.SelectedIndex = 1 And cmbDelivery.SelectedIndex > 0
        nudCodeLength.Enabled = chkPinPassEnabled.Checked
        _propertyPage.Dirty = True
    End Sub

    Private Sub cmbDelivery_SelectedIndexChanged(sender As ComboBox, e As EventArgs) Handles cmbDelivery.SelectedIndexChanged
        ' Only a change made by the user has focus, so loading values from code does not trigger
        ' the contact checks.
        If sender.Focused Then
            Select Case cmbDelivery.SelectedIndex
                ' Index 1 needs a mobile number and index 2 an email address; if it is missing,
                ' the selection goes back to 0, which raises this event again but passes no check.
                Case 1
                    If _user IsNot Nothing Then
                        If String.IsNullOrEmpty(_user.MobileNumber) Then
                            ThreadSafe.MmcMessageBox("The current user account does not have a Cell / Mobile Phone number configured." & vbNewLine & "Add a Cell / Mobile Phone number or select an alternative delivery method.", MessageBoxIcon.Warning, Me)
                            cmbDelivery.SelectedIndex = 0
                        End If
                    End If
                Case 2
                    If _user IsNot Nothing Then
                        If String.IsNullOrEmpty(_user.MailAddress) Then
                            ThreadSafe.MmcMessageBox("The current user account does not have an email address configured." & vbNewLine & "Add an email address or select an alternative delivery method.", MessageBoxIcon.Warning, Me)
                            cmbDelivery.SelectedIndex = 0
                        End If
                    End If
            End Select
        End If
        ' Re-runs the queue-type rules, which also reset both token spinners to their defaults,
        ' e.g. for queue index 1 the lifespan becomes 1 day with 3 tokens.
        cmbQueueType_SelectedIndexChanged(cmbQueueType, EventArgs.Empty)
        cmbQueueType.Enabled = chkPinPassEnabled.Checked And cmbDelivery.SelectedIndex > 0
        nudTokenLifespan.Enabled = chkPinPassEnabled.Checked And cmbQueueType.SelectedIndex = 1 And cmbDelivery.SelectedIndex > 0
        nudTokensPerMessage.Enabled = chkPinPassEnabled.Checked And cmbQueueType.SelectedIndex = 1 And cmbDelivery.SelectedIndex > 0
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkUserMustChangePIN_CheckedChanged(sender As Object, e As EventArgs) Handles chkUserMustChangePIN.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub radPinPassPIN_CheckedChanged(sender As Object, e As EventArgs) Handles radPinPassPINoff.CheckedChanged, radPinPassPINon.CheckedChanged, radPinPassPINisADpassword.CheckedChanged

        ' Runs for both the option being unchecked and the one being checked, so it acts on the
        ' current state rather than on the sender.
        If radPinPassPINon.Checked Then
            ' Switching to PIN-on with no PIN, or one shorter than the global minimum, opens the
            ' PIN prompt at once.
            If _user.PinPassPIN Is Nothing OrElse _user.PinPassPIN.Length < _globalSettings.PinPassPINMinLength Then
                cmdResetPIN_Click(sender, e)
            End If
            chkUserMustChangePIN.Enabled = True
        ElseIf radPinPassPINoff.Checked Then
            If Not _globalSettings.PinPassPINEnforced Then
                ' The PIN is cleared on the user object right away, before UpdateData runs.
                _user.SetPinPassPIN("", False)
            Else
                ' With PIN enforcement on, the selection moves back to the PIN-on option.
                radPinPassPINon.Select()
            End If
            chkUserMustChangePIN.Enabled = False
            chkUserMustChangePIN.Checked = False
        ElseIf radPinPassPINisADpassword.Checked Then
            chkUserMustChangePIN.Enabled = False
            chkUserMustChangePIN.Checked = False
        End If
        cmdResetPIN.Enabled = radPinPassPINon.Checked
        _propertyPage.Dirty = True
    End Sub

    Private Sub nudCodeLength_ValueChanged(sender As Object, e As EventArgs) Handles nudCodeLength.ValueChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub nudTokenLifespan_ValueChanged(sender As Object, e As EventArgs) Handles nudTokenLifespan.ValueChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub nudTokensPerMessage_ValueChanged(sender As Object, e As EventArgs) Handles nudTokensPerMessage.ValueChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub cmbQueueType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbQueueType.SelectedIndexChanged
        ' Queue index 1 measures lifespan in days (default 1, 3 tokens); any other queue uses
        ' minutes with the global real-time lifespan and 1 token. That global value must lie
        ' within 1..45, or the Value setter throws.
        If chkPinPassEnabled.Checked And cmbQueueType.SelectedIndex = 1 And cmbDelivery.SelectedIndex > 0 Then
            nudTokenLifespan.Enabled = True
            nudTokenLifespan.Value = 1
            nudTokensPerMessage.Enabled = True
            nudTokensPerMessage.Value = 3
            lblDays.Text = "Days"
        Else
            nudTokenLifespan.Enabled = False
            nudTokenLifespan.Value = _globalSettings.RealTimeTokenLifespan
            nudTokensPerMessage.Enabled = False
            nudTokensPerMessage.Value = 1
            lblDays.Text = "Minutes"
        End If
        _propertyPage.Dirty = True
    End Sub

    Private Sub cmdResetPIN_Click(sender As Object, e As EventArgs) Handles cmdResetPIN.Click
        Dim newPIN As String = String.Empty
        Dim newPin2 As String
        Dim title As String = cmdResetPIN.Text
        ' Repeats the prompt until a PIN passes the checks; an empty entry, which includes
        ' cancelling InputBox, leaves without any change.
        While String.IsNullOrEmpty(newPIN)
            newPIN = InputBox("Enter the new PIN.", title)
            If String.IsNullOrEmpty(newPIN) Then Exit Sub
            If newPIN.Length >= _globalSettings.PinPassPINMinLength Then
                ' The pattern matches any string that has at least one non-digit character, so
                ' "12a4" is rejected while "1234" passes once it meets the minimum length.
                If newPIN Like "*[!0-9]*" Then
                    ThreadSafe.MmcMessageBox("The PIN may only contain digits from 0 to 9, please try again.", MessageBoxIcon.Warning, title, Me)
                    newPIN = String.Empty
                End If
            Else
                ThreadSafe.MmcMessageBox("The PIN must be at least " & _globalSettings.PinPassPINMinLength.ToString & " digits long, please try again.", MessageBoxIcon.Warning, title, Me)
                newPIN = String.Empty
            End If
        End While
        newPin2 = InputBox("Re-enter the new PIN to confirm.", title)
        ' If the two entries differ, the handler calls itself to restart the whole prompt, adding
        ' one stack level for each mismatch.
        If newPIN = newPin2 Then
            Try
                ' The PIN is set on the user object, and Dirty is raised so that the next
                ' UpdateData saves it.
                _user.SetPinPassPIN(newPIN, False)
                _propertyPage.Dirty = True
                ThreadSafe.MmcMessageBox("New PIN accepted.", MessageBoxIcon.Information, title, Me)
            Catch ex As Exception
                ThreadSafe.MmcMessageBox(ex.Message, MessageBoxIcon.Error, title, Me)
            End Try
        Else
            ThreadSafe.MmcMessageBox("The PIN's entered do not match, please try again.", MessageBoxIcon.Warning, title, Me)
            cmdResetPIN_Click(sender, e)
        End If
    End Sub


End Class
