' Loads a user's pin-grid and two-factor settings into the form's controls, lets them be edited,
' and saves them back to the user. The constructor keeps the user and the owning property page.
' RefreshData copies user values into the controls and works out which controls are enabled.
' UpdateData copies them back and saves. Event handlers keep the enabled states in step and mark
' the page dirty. Enabling cascades: pin grid checked, then licensed and checked 2FA, then a
' delivery index above 0, then queue type index 1 for the token lifespan.
#Region "Imports directives"
Imports Fenrirex.PasswordSecurity
Imports Fenrirex.Core
#End Region

Public Class MMCUserPropertiesPinGridForm

#Region "Member variables"
    ''' <summary>
    ''' MMC Console property page that embedds this control
    ''' </summary>
    ''' <remarks></remarks>
    Private _propertyPage As FenrirexUserPropertiesPinGrid

    ''' <summary>
    ''' User account selected in the Fenrirex node.
    ''' </summary>
    ''' <remarks></remarks>
    Private _user As User
#End Region

#Region "Public interface"
    Public Sub New(parentPropertyPage As FenrirexUserPropertiesPinGrid, user As User)

        InitializeComponent()

        _user = user

        ' Only the licence manager's Mfa answer decides this group's state, and it is read once,
        ' when the form is built.
        grpTokenDeliverySettings.Enabled = Core.Singleton.Instance.GetLicenceManager.HasLicence(LicenceProducts.Mfa)

        _propertyPage = parentPropertyPage

    End Sub

    ''' <summary>
    ''' Assigning control values here fires the change handlers, and those set Dirty to True. That
    ''' is why the method clears Dirty as its last step.
    ''' </summary>
    Public Sub RefreshData()
        ' The range must be set before Value is assigned. A stored lifespan outside 1 to 90 makes
        ' the setter throw, and the Catch then falls back to 1.
        nudTokenLifespan.Minimum = 1
        nudTokenLifespan.Maximum = 90

        chkPinGridEnabled.Checked = _user.PinGridEnabled
        chkUserMustChangePattern.Checked = _user.PinGridMIPMustChange
        chkPatternNeverExpires.Checked = _user.PinGridMIPNeverExpires
        chkEnable2FA.Checked = _user.PinGridEnable2FA
        chkRequire2FA.Checked = _user.PinGridRequire2FA

        ' The stored delivery value is used directly as the index. A value at or beyond the item
        ' count gives -1, meaning no selection. For example, a stored 5 with three items gives -1,
        ' and the empty-text check below then falls back to the first item.
        cmbDelivery.SelectedIndex = If(_user.PinGridDelivery < cmbDelivery.Items.Count, _user.PinGridDelivery, -1)
        ' The stored queue type is one-based and the combo is zero-based, so a stored 2 selects
        ' index 1. UpdateData adds the 1 back.
        cmbQueueType.SelectedIndex = _user.PinGridQueueType - 1
        Try
            ' This runs after the queue type is selected, because the queue handler overwrites the
            ' lifespan. Assigning here keeps the stored value rather than the handler's default.
            nudTokenLifespan.Value = _user.PinGridTokenLifespan
        Catch ex As Exception
            nudTokenLifespan.Value = 1
        End Try

        If cmbDelivery.Text = "" Then
            cmbDelivery.Text = cmbDelivery.Items(0)
        End If

        If cmbQueueType.Text = "" Then
            cmbQueueType.Text = cmbQueueType.Items(0)
        End If

        chkUserMustChangePattern.Enabled = chkPinGridEnabled.Checked
        chkPatternNeverExpires.Enabled = chkPinGridEnabled.Checked
        ' When the user already has 2FA on, the box is editable only if the pin grid is checked
        ' and Mfa is licensed. Otherwise the licence alone decides.
        If _user.PinGridEnable2FA Then
            chkEnable2FA.Enabled = (chkPinGridEnabled.Checked And Core.Singleton.Instance.GetLicenceManager.HasLicence(LicenceProducts.Mfa))
        Else
            chkEnable2FA.Enabled = Core.Singleton.Instance.GetLicenceManager.HasLicence(LicenceProducts.Mfa)
        End If
        ' Require 2FA is editable only while Enable 2FA is both enabled and checked.
        chkRequire2FA.Enabled = chkEnable2FA.Enabled And chkEnable2FA.Checked

        ' The grid size is shown as read-only text. Only 6 and 8 squares are recognised.
        If _user.PinGridMatrixNumberOfSquares = 6 Then
            txtGridSize.Text = "6 x 6"
        ElseIf _user.PinGridMatrixNumberOfSquares = 8 Then
            txtGridSize.Text = "8 x 8"
        Else
            txtGridSize.Text = "Unknown"
        End If

        cmbDelivery.Enabled = chkPinGridEnabled.Checked And chkEnable2FA.Enabled And chkEnable2FA.Checked
        ' The queue type needs a delivery index above 0, so the first delivery item leaves it
        ' disabled.
        cmbQueueType.Enabled = chkPinGridEnabled.Checked And chkEnable2FA.Enabled And chkEnable2FA.Checked And (cmbDelivery.SelectedIndex > 0)
        ' The lifespan is editable only with queue index 1 and a delivery other than the first
        ' item.
        nudTokenLifespan.Enabled = chkPinGridEnabled.Checked And chkEnable2FA.Enabled And chkEnable2FA.Checked And cmbQueueType.SelectedIndex = 1 And cmbDelivery.SelectedIndex > 0

        ' At this point the data has been reloaded from the directory object.
        _propertyPage.Dirty = False
    End Sub

    ''' <summary>
    ''' If a setter or Save throws, the error is shown in a message box and Dirty is not cleared, so
    ''' the page still counts as changed.
    ''' </summary>
    Public Sub UpdateData()
        Try

            If chkPinGridEnabled.Checked Then
                ' The pin grid is switched through the user's methods rather than a property. The
                ' other settings are set as properties below.
                _user.EnablePinGrid(False)
            Else
                _user.DisablePinGrid(False)
            End If

            _user.PinGridMIPMustChange = chkUserMustChangePattern.Checked
            _user.PinGridMIPNeverExpires = chkPatternNeverExpires.Checked
            _user.PinGridEnable2FA = chkEnable2FA.Checked
            _user.PinGridRequire2FA = CBool(chkRequire2FA.Checked)
            ' With no selection, -1 is stored here and 0 for the queue type. RefreshData maps both
            ' back to no selection.
            _user.PinGridDelivery = cmbDelivery.SelectedIndex
            _user.PinGridQueueType = cmbQueueType.SelectedIndex + 1
            _user.PinGridTokenLifespan = Convert.ToInt32(nudTokenLifespan.Value)

            _user.Save(False)

            ' At this point the data has been saved to the directory object.
            _propertyPage.Dirty = False

        Catch ex As Exception
            ThreadSafe.MmcMessageBox(("An error occurred while saving the user information to the directory." &
                              (ControlChars.CrLf + ex.Message)),
                              Windows.Forms.MessageBoxIcon.Error,
                              Me)
        End Try
    End Sub
#End Region

#Region "Event handlers"
    ''' <summary>
    ''' This applies the same cascade as RefreshData, except that Enable 2FA here always requires
    ''' the pin grid to be checked.
    ''' </summary>
    Private Sub chkPinGridEnabled_CheckedChanged(sender As Object, e As EventArgs) Handles chkPinGridEnabled.CheckedChanged

        chkUserMustChangePattern.Enabled = chkPinGridEnabled.Checked
        chkPatternNeverExpires.Enabled = chkPinGridEnabled.Checked

        ' Changing Enabled raises chkEnable2FA_EnabledChanged, which updates Require 2FA.
        chkEnable2FA.Enabled = (chkPinGridEnabled.Checked And Core.Singleton.Instance.GetLicenceManager.HasLicence(LicenceProducts.Mfa))

        cmbDelivery.Enabled = chkPinGridEnabled.Checked And chkEnable2FA.Enabled And chkEnable2FA.Checked
        cmbQueueType.Enabled = chkPinGridEnabled.Checked And chkEnable2FA.Enabled And chkEnable2FA.Checked And (cmbDelivery.SelectedIndex > 0)
        nudTokenLifespan.Enabled = chkPinGridEnabled.Checked And chkEnable2FA.Enabled And chkEnable2FA.Checked And cmbQueueType.SelectedIndex = 1 And cmbDelivery.SelectedIndex > 0

        _propertyPage.Dirty = True
    End Sub

    Private Sub chkMIPNeverExpires_CheckedChanged(sender As Object, e As EventArgs) Handles chkPatternNeverExpires.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkUserMustChangeMIP_CheckedChanged(sender As Object, e As EventArgs) Handles chkUserMustChangePattern.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkRequire2FA_CheckedChanged(sender As Object, e As EventArgs) Handles chkRequire2FA.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkEnable2FA_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnable2FA.CheckedChanged
        chkRequire2FA.Enabled = (chkEnable2FA.Enabled And chkEnable2FA.Checked)

        cmbDelivery.Enabled = chkPinGridEnabled.Checked And chkEnable2FA.Enabled And chkEnable2FA.Checked
        cmbQueueType.Enabled = chkPinGridEnabled.Checked And chkEnable2FA.Enabled And chkEnable2FA.Checked And (cmbDelivery.SelectedIndex > 0)
        nudTokenLifespan.Enabled = chkPinGridEnabled.Checked And chkEnable2FA.Enabled And chkEnable2FA.Checked And cmbQueueType.SelectedIndex = 1 And cmbDelivery.SelectedIndex > 0

        ' Clearing Require 2FA raises its own CheckedChanged, which also marks the page dirty.
        If Not chkEnable2FA.Checked Then chkRequire2FA.Checked = False

        _propertyPage.Dirty = True
    End Sub

    ''' <summary>
    ''' This keeps Require 2FA in step when other handlers change whether Enable 2FA is enabled, for
    ''' example when the pin grid is unchecked.
    ''' </summary>
    Private Sub chkEnable2FA_EnabledChanged(sender As Object, e As EventArgs) Handles chkEnable2FA.EnabledChanged
        If chkEnable2FA.Enabled Then
            chkRequire2FA.Enabled = chkEnable2FA.Checked
        Else
            chkRequire2FA.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Any queue change resets the lifespan. Queue index 1 with a delivery makes it editable,
    ''' starting at 1 day. Otherwise it is disabled and takes the global real-time lifespan in
    ''' minutes, which must lie within 1 to 90 or the assignment throws.
    ''' </summary>
    Private Sub cmbQueueType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbQueueType.SelectedIndexChanged

        If chkPinGridEnabled.Checked And cmbQueueType.SelectedIndex = 1 And cmbDelivery.SelectedIndex > 0 Then
            nudTokenLifespan.Enabled = True
            nudTokenLifespan.Value = 1
            lblDays.Text = "Days"
        Else
            nudTokenLifespan.Enabled = False
            nudTokenLifespan.Value = Core.Singleton.Instance.GetGlobalSettings.RealTimeTokenLifespan
            lblDays.Text = "Minutes"
        End If

        _propertyPage.Dirty = True
    End Sub

    Private Sub nudTokenLifespan_ValueChanged(sender As Object, e As EventArgs) Handles nudTokenLifespan.ValueChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub cmbDelivery_SelectedIndexChanged(sender As ComboBox, e As EventArgs) Handles cmbDelivery.SelectedIndexChanged
        ' Checks run only while the combo has focus. Selections made in code, such as those from
        ' RefreshData, skip the prompts.
        If sender.Focused Then
            Select Case cmbDelivery.SelectedIndex
                Case 0 'No delivery/Soft Token
                Case 1 'SMS / Text
                    If _user IsNot Nothing Then
                        If String.IsNullOrEmpty(_user.MobileNumber) Then
                            ThreadSafe.MmcMessageBox(("The current user account does not have a Cell / Mobile Phone number configured." &
                                 (ControlChars.CrLf &
                                 "Add a Cell / Mobile Phone number or select an alternative delivery method.")),
                                 Windows.Forms.MessageBoxIcon.Exclamation,
                                 Me)
                            ' Resetting to 0 re-enters this handler. Index 0 needs no check, so
                            ' the reset goes through.
                            cmbDelivery.SelectedIndex = 0
                        End If
                    End If
                Case 2 'Email
                    If _user IsNot Nothing Then
                        If String.IsNullOrEmpty(_user.MailAddress) Then
                            ThreadSafe.MmcMessageBox(("The current user account does not have an email address configured." &
                                 (ControlChars.CrLf &
                                 "Add an email address or select an alternative delivery method.")),
                                 Windows.Forms.MessageBoxIcon.Exclamation,
                                 Me)
                            cmbDelivery.SelectedIndex = 0
                        End If
                    End If
            End Select
        End If

        ' The queue handler is called directly so the lifespan and its unit follow the new
        ' delivery choice. The two lines below recompute enabled states without the pin-grid
        ' check.
        cmbQueueType_SelectedIndexChanged(cmbQueueType, EventArgs.Empty)
        cmbQueueType.Enabled = chkEnable2FA.Enabled And chkEnable2FA.Checked And (cmbDelivery.SelectedIndex > 0)
        nudTokenLifespan.Enabled = chkEnable2FA.Enabled And chkEnable2FA.Checked And cmbQueueType.SelectedIndex = 1 And cmbDelivery.SelectedIndex > 0
        _propertyPage.Dirty = True
    End Sub
#End Region

End Class
