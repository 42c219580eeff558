''' <summary>
''' Edits one user's PinPhrase settings on a parent property page. RefreshData copies the user's
''' stored values into the controls, sets their limits and decides which controls can be edited.
''' UpdateData writes the controls back to the same user object and saves it. The change handlers
''' keep a chain of enabled states in step: PinPhrase enabled, then licensed and checked 2FA, then a
''' non-zero delivery method, then queue type index 1, which allows a token lifespan in days. Every
''' handler marks the parent page dirty, and a successful refresh or save clears that flag again.
''' </summary>
Public Class MMCUserPropertiesPinPhraseForm
    ''' <summary>
    ''' Parent page whose Dirty flag is set by every change handler and cleared after a refresh or a
    ''' successful save.
    ''' </summary>
    Private _propertyPage As FenrirexUserPropertiesPinPhrase
    Private _user As Core.User

#Region "Constructors"

    Public Sub New(ByVal parentPropertyPage As FenrirexUserPropertiesPinPhrase, ByVal user As Core.User)
        Me.InitializeComponent()
        ' Initialize User
        _user = user
        ' The delivery settings group can be used only when the Mfa licence is present; otherwise
        ' the whole group stays disabled.
        grpTokenDeliverySettings.Enabled = Core.Singleton.Instance.GetLicenceManager.HasLicence(Core.LicenceProducts.Mfa)

        ' Parent reference
        _propertyPage = parentPropertyPage
    End Sub
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Setting control values below fires the change handlers, which mark the page dirty, so the
    ''' method clears Dirty as its final step.
    ''' </summary>
    Public Sub RefreshData()

        '' Set min and max answer length
        nudCodeLength.Minimum = 3
        nudCodeLength.Maximum = 10
        ' The code length must be shorter than the shortest stored answer, so the maximum starts
        ' at 10 and is then narrowed: a shortest answer of 7 gives a maximum of 6, and one of 12
        ' leaves it at 10.
        Dim ShortAnswerLength As Integer = PinPhrase.Engine.GetShortestAnswerLength(_user.PinPhraseAnswers)

        If ShortAnswerLength <= 10 Then
            ' If the shortest answer is 3, the limit would be 2, which is below the minimum of 3,
            ' so PinPhrase is disabled for the user and the maximum stays at 10.
            If ShortAnswerLength - 1 >= 3 Then
                nudCodeLength.Maximum = ShortAnswerLength - 1
            Else ' If this number is too small, Disable PinPhrase for this user
                _user.DisablePinPhrase(False)
            End If
        End If

        nudTokenLifespan.Minimum = 1
        nudTokenLifespan.Maximum = 45


        ' Set up general PinPhrase options
        chkPinPhraseEnabled.Checked = _user.PinPhraseEnabled
        chkPinPhraseAnswersMustChange.Checked = _user.PinPhraseAnswersMustChange
        chkEnable2FA.Checked = _user.PinPhraseEnable2FA
        chkRequire2FA.Checked = _user.PinPhraseRequire2FA

        '' Set up Delivery Method
        cmbDelivery.SelectedIndex = If(_user.PinPhraseDelivery < cmbDelivery.Items.Count, _user.PinPhraseDelivery, -1)

        '' Set up Codelength
        If (_user.PinPhraseCodeLength = 0) Then
            ' A stored code length of 0 means the full answer is used, so the length controls are
            ' greyed out.
            chkUseFullAnswer.Checked = True
            lblCodeLength.Enabled = False
            nudCodeLength.Enabled = False
            lblDigits.Enabled = False
        Else
            ' NumericUpDown.Value throws when the value lies outside Minimum..Maximum. For
            ' example, a stored 8 when the maximum has been narrowed to 6 falls back to 3.
            Try
                lblCodeLength.Enabled = True
                nudCodeLength.Enabled = True
                lblDigits.Enabled = True
                nudCodeLength.Value = _user.PinPhraseCodeLength
            Catch ex As Exception
                nudCodeLength.Value = 3
            End Try
        End If

        ' The stored queue type is 1-based and the combo index is 0-based. UpdateData adds 1 back
        ' when saving.
        cmbQueueType.SelectedIndex = _user.PinPhraseQueueType - 1

        '' Set up Token Lifespan
        Try
            ' A stored lifespan outside 1..45 makes the assignment throw, and the value falls back
            ' to 1.
            nudTokenLifespan.Value = _user.PinPhraseTokenLifespan
        Catch ex As Exception
            nudTokenLifespan.Value = 1
        End Try

        ' When no delivery method or queue type is selected, the combo shows its first item
        ' instead of staying blank.
        If cmbDelivery.Text = "" Then
            cmbDelivery.Text = cmbDelivery.Items(0)
        End If
        If cmbQueueType.Text = "" Then
            cmbQueueType.Text = cmbQueueType.Items(0)
        End If

        ' Set up enable / disable
        chkPinPhraseAnswersMustChange.Enabled = chkPinPhraseEnabled.Checked

        ' If 2FA is already on, it can be edited only while PinPhrase is checked. If it is off,
        ' only the licence decides, matching the check in the PinPhrase checkbox handler.
        If _user.PinPhraseEnable2FA Then
            chkEnable2FA.Enabled = chkPinPhraseEnabled.Checked And Core.Singleton.Instance.GetLicenceManager.HasLicence(Core.LicenceProducts.Mfa)
        Else
            chkEnable2FA.Enabled = Core.Singleton.Instance.GetLicenceManager.HasLicence(Core.LicenceProducts.Mfa)
        End If

        ' Require 2FA needs an enabled, checked 2FA box and a delivery method other than index 0.
        chkRequire2FA.Enabled = chkEnable2FA.Enabled And chkEnable2FA.Checked And cmbDelivery.SelectedIndex <> 0
        cmbDelivery.Enabled = chkPinPhraseEnabled.Checked And chkEnable2FA.Enabled And chkEnable2FA.Checked
        cmbQueueType.Enabled = chkPinPhraseEnabled.Checked And chkEnable2FA.Enabled And chkEnable2FA.Checked And (cmbDelivery.SelectedIndex > 0)
        ' The token lifespan is editable only when queue type index 1 is combined with a delivery
        ' method above index 0, the same test used in the queue type handler.
        nudTokenLifespan.Enabled = chkPinPhraseEnabled.Checked And chkEnable2FA.Enabled And chkEnable2FA.Checked And cmbQueueType.SelectedIndex = 1 And (cmbDelivery.SelectedIndex > 0)

        ' Set up properties page
        _propertyPage.Dirty = False
    End Sub

    ''' <summary>
    ''' Copies every control into the user and saves it. Dirty is cleared only if the save succeeds;
    ''' any exception shows a message and leaves the page dirty.
    ''' </summary>
    Public Sub UpdateData()
        Try
            If chkPinPhraseEnabled.Checked Then
                _user.EnablePinPhrase(False)
            Else
                _user.DisablePinPhrase(False)
            End If
            _user.PinPhraseAnswersMustChange = chkPinPhraseAnswersMustChange.Checked
            _user.PinPhraseEnable2FA = chkEnable2FA.Checked
            _user.PinPhraseRequire2FA = chkRequire2FA.Checked
            ' A delivery index of -1, meaning nothing is selected, is stored as it is.
            _user.PinPhraseDelivery = cmbDelivery.SelectedIndex
            If chkUseFullAnswer.Checked Then
                ' 0 is the marker RefreshData reads back as "use full answer".
                _user.PinPhraseCodeLength = 0
            Else
                _user.PinPhraseCodeLength = Convert.ToInt32(nudCodeLength.Value)
            End If
            ' This reverses the 0-based to 1-based shift applied in RefreshData.
            _user.PinPhraseQueueType = cmbQueueType.SelectedIndex + 1
            _user.PinPhraseTokenLifespan = Convert.ToInt32(nudTokenLifespan.Value)

            _user.Save(False)

            ' Set up property page
            _propertyPage.Dirty = False

        Catch ex As Exception
            ThreadSafe.MmcMessageBox("An error occurred while saving the user information to the directory." & vbNewLine & ex.Message, MessageBoxIcon.Error, Me)
        End Try
    End Sub
#End Region

#Region "Events"

#Region "PinPhrase enable checkbox"
    ''' <summary>
    ''' The whole chain below PinPhrase is recomputed from the top, because each level depends on
    ''' the one before it.
    ''' </summary>
    Private Sub chkPinPhraseEnabled_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkPinPhraseEnabled.CheckedChanged
        chkPinPhraseAnswersMustChange.Enabled = chkPinPhraseEnabled.Checked
        chkEnable2FA.Enabled = chkPinPhraseEnabled.Checked And Core.Singleton.Instance.GetLicenceManager.HasLicence(Core.LicenceProducts.Mfa)
        cmbDelivery.Enabled = chkPinPhraseEnabled.Checked And chkEnable2FA.Enabled And chkEnable2FA.Checked
        cmbQueueType.Enabled = chkPinPhraseEnabled.Checked And chkEnable2FA.Enabled And chkEnable2FA.Checked And (cmbDelivery.SelectedIndex > 0)
        nudTokenLifespan.Enabled = chkPinPhraseEnabled.Checked And chkEnable2FA.Enabled And chkEnable2FA.Checked And cmbQueueType.SelectedIndex = 1 And (cmbDelivery.SelectedIndex > 0)

        ' Set up properties page
        _propertyPage.Dirty = True
    End Sub
#End Region

#Region "User Must Change Answers Checkbox"
    Private Sub chkUserMustProvideAnswers_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkPinPhraseAnswersMustChange.CheckedChanged
        ' Set up properties page
        _propertyPage.Dirty = True
    End Sub
#End Region

#Region "Enable PinPhrase 2FA Checkbox"
    Private Sub chkRequire2FA_CheckedChanged(sender As Object, e As EventArgs) Handles chkRequire2FA.CheckedChanged
        ' Set up properties page
        _propertyPage.Dirty = True
    End Sub

#End Region

    ''' <summary>
    ''' The 2FA checkbox's own change re-derives every dependent control. Unchecking it also clears
    ''' Require 2FA, so that setting cannot be saved as on while 2FA is off.
    ''' </summary>
    Private Sub chkEnable2FA_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnable2FA.CheckedChanged
        chkRequire2FA.Enabled = chkEnable2FA.Enabled And chkEnable2FA.Checked And cmbDelivery.SelectedIndex <> 0
        cmbDelivery.Enabled = chkPinPhraseEnabled.Checked And chkEnable2FA.Enabled And chkEnable2FA.Checked
        cmbQueueType.Enabled = chkPinPhraseEnabled.Checked And chkEnable2FA.Enabled And chkEnable2FA.Checked And (cmbDelivery.SelectedIndex > 0)
        nudTokenLifespan.Enabled = chkPinPhraseEnabled.Checked And chkEnable2FA.Enabled And chkEnable2FA.Checked And cmbQueueType.SelectedIndex = 1 And (cmbDelivery.SelectedIndex > 0)
        If Not chkEnable2FA.Checked Then
            chkRequire2FA.Checked = False
        End If
        ' Set up properties page
        _propertyPage.Dirty = True
    End Sub

    ''' <summary>
    ''' Other handlers change chkEnable2FA.Enabled, so this keeps Require 2FA from staying editable
    ''' while 2FA itself is greyed out.
    ''' </summary>
    Private Sub chkEnable2FA_EnabledChanged(sender As Object, e As EventArgs) Handles chkEnable2FA.EnabledChanged
        If chkEnable2FA.Enabled Then
            chkRequire2FA.Enabled = chkEnable2FA.Checked And cmbDelivery.SelectedIndex <> 0
        Else
            chkRequire2FA.Enabled = False
        End If
    End Sub


    ''' <summary>
    ''' When "use full answer" is unchecked, the stored length is restored. A stored 0 is below the
    ''' minimum of 3, so it throws and 3 is used instead.
    ''' </summary>
    Private Sub chkUseFullAnswer_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseFullAnswer.CheckedChanged
        If chkUseFullAnswer.Checked Then
            lblCodeLength.Enabled = False
            nudCodeLength.Enabled = False
            lblDigits.Enabled = False
        Else
            Try
                lblCodeLength.Enabled = True
                nudCodeLength.Enabled = True
                lblDigits.Enabled = True
                nudCodeLength.Value = _user.PinPhraseCodeLength
            Catch ex As Exception
                nudCodeLength.Value = 3
            End Try
        End If
        ' Set up properties page
        _propertyPage.Dirty = True
    End Sub

    Private Sub nudCodeLength_ValueChanged(sender As Object, e As EventArgs) Handles nudCodeLength.ValueChanged
        ' Set up properties page
        _propertyPage.Dirty = True
    End Sub

    ''' <summary>
    ''' Queue index 1 with a real delivery method gives a lifespan in days, reset to 1. Any other
    ''' case shows the global real-time lifespan in minutes in a greyed-out control. Either branch
    ''' overwrites any value entered earlier.
    ''' </summary>
    Private Sub cmbQueueType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbQueueType.SelectedIndexChanged
        If chkPinPhraseEnabled.Checked And cmbQueueType.SelectedIndex = 1 And (cmbDelivery.SelectedIndex > 0) Then
            nudTokenLifespan.Enabled = True
            nudTokenLifespan.Value = 1
            lblDays.Text = "Days"
        Else
            nudTokenLifespan.Enabled = False
            nudTokenLifespan.Value = Core.Singleton.Instance.GetGlobalSettings.RealTimeTokenLifespan
            lblDays.Text = "Minutes"
        End If

        ' Set up properties page
        _propertyPage.Dirty = True
    End Sub

    Private Sub nudTokenLifespan_ValueChanged(sender As Object, e As EventArgs) Handles nudTokenLifespan.ValueChanged
        ' Set up properties page
        _propertyPage.Dirty = True
    End Sub

    ''' <summary>
    ''' The contact checks run only when the combo has focus, so selections made by code, such as in
    ''' RefreshData, raise no warnings. SMS needs a mobile number and email needs an address; if
    ''' either is missing, the selection falls back to index 0.
    ''' </summary>
    Private Sub cmbDelivery_SelectedIndexChanged(sender As ComboBox, e As EventArgs) Handles cmbDelivery.SelectedIndexChanged
        If sender.Focused Then
            Select Case cmbDelivery.SelectedIndex
                Case 0
                    chkRequire2FA.Enabled = False
                Case 1
                    chkRequire2FA.Enabled = True
                    If _user IsNot Nothing Then
                        If String.IsNullOrEmpty(_user.MobileNumber) Then
                            ThreadSafe.MmcMessageBox("The current user account does not have a Cell / Mobile Phone number configured." & vbNewLine & "Add a Cell / Mobile Phone number or select an alternative delivery method.", MessageBoxIcon.Warning, Me)
                            cmbDelivery.SelectedIndex = 0
                        End If

                    End If
                Case 2
                    chkRequire2FA.Enabled = True
                    If _user IsNot Nothing Then
                        If String.IsNullOrEmpty(_user.MailAddress) Then
                            ThreadSafe.MmcMessageBox("The current user account does not have an email address configured." & vbNewLine & "Add an email address or select an alternative delivery method.", MessageBoxIcon.Warning, Me)
                            cmbDelivery.SelectedIndex = 0
                        End If

                    End If
            End Select
        End If

        ' The queue type handler is called directly to refresh the lifespan value and its unit for
        ' the new delivery method, and then the dependent enabled states are set again.
        cmbQueueType_SelectedIndexChanged(cmbQueueType, EventArgs.Empty)
        cmbQueueType.Enabled = chkEnable2FA.Enabled And chkEnable2FA.Checked And (cmbDelivery.SelectedIndex > 0)
        nudTokenLifespan.Enabled = chkEnable2FA.Enabled And chkEnable2FA.Checked And cmbQueueType.SelectedIndex = 1 And (cmbDelivery.SelectedIndex > 0)

        ' Set up properties page
        _propertyPage.Dirty = True
    End Sub

#End Region

End Class
