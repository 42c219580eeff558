' Binds a property-page form to the web portal settings kept in a shared GlobalSettings object,
' covering two portals whose settings are prefixed Ssp and Wmp. RefreshData fills both
' logon-technology drop-downs and copies the stored values into the controls. It adds the MFA
' choices only when the licence manager reports an Mfa licence. UpdateData maps the controls back
' by their display text, saves the settings, and then stops and starts a Windows service. Event
' handlers enable or disable dependent checkboxes and set the parent page's Dirty flag;
' RefreshData clears that flag after loading, and a successful save clears it again.
Imports System.ComponentModel
Imports System.ServiceProcess
Imports Fenrirex.Core

Partial Public Class MMCSettingsPropertiesWebPortalForm

#Region "Private properties"
    ''' <summary>
    ''' Parent page whose Dirty flag every change handler sets, and which RefreshData and a
    ''' successful UpdateData clear.
    ''' </summary>
    Private _propertyPage As FenrirexSettingsPropertiesWebPortal
    ''' <summary>
    ''' Settings object read by RefreshData and written and saved by UpdateData.
    ''' </summary>
    Private _globalSettings As Core.GlobalSettings
    ''' <summary>
    ''' Taken from the singleton and asked for the Mfa licence, which decides which list entries and
    ''' checkboxes are offered.
    ''' </summary>
    Private _licenceManager As Licensing.LicenceManager
#End Region

#Region "Constructor"
    Public Sub New(parentPropertyPage As FenrirexSettingsPropertiesWebPortal, globalsettings As GlobalSettings)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        _globalSettings = globalsettings
        _licenceManager = Singleton.Instance().GetLicenceManager()

        ' Same dependency the CheckedChanged handler keeps: the on-reset unlock option is usable
        ' only while unlocking is allowed. RefreshData later sets the parent box, and if that
        ' changes its value the handler re-syncs this one.
        chkSspUnlockMasterAccountOnPasswordReset.Enabled = chkSspAllowUnlockMasterAccount.Checked
        cmbSspTechnology.Enabled = True
        lblSspTechnology.Enabled = True
        cmbWmpTechnology.Enabled = True

        _propertyPage = parentPropertyPage
    End Sub
#End Region

#Region "Public methods"
    Public Sub RefreshData()
        ' MFA entries are added first, so with the licence index 0 is the Auto entry; without it
        ' each list holds only Password and Windows Authentication, so index 0 is Password.
        If _licenceManager.HasLicence(LicenceProducts.Mfa) Then
            cmbSspTechnology.Items.Add("Auto (MFA only)")
            cmbSspTechnology.Items.Add("PINgrid")
            cmbSspTechnology.Items.Add("PINphrase")
            cmbSspTechnology.Items.Add("PINpass")
            cmbWmpTechnology.Items.Add("Auto (MFA only)")
            cmbWmpTechnology.Items.Add("PINgrid")
            cmbWmpTechnology.Items.Add("PINphrase")
            cmbWmpTechnology.Items.Add("PINpass")
        End If
        cmbSspTechnology.Items.Add("Password")
        cmbSspTechnology.Items.Add("Windows Authentication")
        cmbWmpTechnology.Items.Add("Password")
        cmbWmpTechnology.Items.Add("Windows Authentication")

        ' Selects the entry whose text matches the stored technology. FindStringExact returns -1
        ' when the text is absent, for example a stored Pattern with no Mfa licence, which leaves
        ' no selection and empty Text; the checks at the end handle that. Any exception falls back
        ' to the first entry.
        Try
            Select Case _globalSettings.SspLogonTechnology
                Case PortalLogonTechnologies.Auto
                    cmbSspTechnology.SelectedIndex = 0
                Case PortalLogonTechnologies.Auto
                    cmbSspTechnology.SelectedIndex = cmbSspTechnology.FindStringExact("Auto (MFA only)")
                Case PortalLogonTechnologies.Pattern
                    cmbSspTechnology.SelectedIndex = cmbSspTechnology.FindStringExact("PINgrid")
                Case PortalLogonTechnologies.Phrase
                    cmbSspTechnology.SelectedIndex = cmbSspTechnology.FindStringExact("PINphrase")
                Case PortalLogonTechnologies.Otc
                    cmbSspTechnology.SelectedIndex = cmbSspTechnology.FindStringExact("PINpass")
                Case PortalLogonTechnologies.Password
                    cmbSspTechnology.SelectedIndex = cmbSspTechnology.FindStringExact("Password")
                Case PortalLogonTechnologies.Windows
                    cmbSspTechnology.SelectedIndex = cmbSspTechnology.FindStringExact("Windows Authentication")
            End Select
        Catch ex As Exception
            cmbSspTechnology.SelectedIndex = 0
        End Try

        ' Checked only when both the stored flag and the Mfa licence are true, so an unlicensed
        ' install always shows it unticked.
        chkSspDevicelessMfa.Checked = (_globalSettings.SspDevicelessMfa And _licenceManager.HasLicence(LicenceProducts.Mfa))
        txtSspUrl.Text = _globalSettings.SspUrl
        ' Each box tests its own bit of the stored value, so a value holding both Sms and Email
        ' ticks both boxes.
        chkSspPasswordResetSms.Checked = (_globalSettings.SspPasswordReset And SspPasswordResetOptions.Sms) = SspPasswordResetOptions.Sms
        chkSspPasswordResetEmail.Checked = (_globalSettings.SspPasswordReset And SspPasswordResetOptions.Email) = SspPasswordResetOptions.Email
        chkSspAllowResetAdPassword.Checked = _globalSettings.SspAllowResetAdPassword
        chkSspAllowUnlockMasterAccount.Checked = _globalSettings.SspAllowUnlockMasterAccount
        chkSspUnlockMasterAccountOnPasswordReset.Checked = _globalSettings.SspUnlockMasterAccountOnPasswordReset
        chkSspAllowMobilePhoneUpdate.Checked = _globalSettings.SspAllowUpdateMobilePhoneNumber
        ' Without the licence this box is disabled and, by the next line, unticked.
        chkSspAllowTokenDeviceChange.Enabled = _licenceManager.HasLicence(LicenceProducts.Mfa)
        chkSspAllowTokenDeviceChange.Checked = (_globalSettings.SspAllowTokenDeviceChange And _licenceManager.HasLicence(LicenceProducts.Mfa))

        Try
            ' Same text lookup and fallback for the Wmp portal.
            Select Case _globalSettings.WmpLogonTechnology
                Case PortalLogonTechnologies.Auto
                    cmbWmpTechnology.SelectedIndex = 0
                Case PortalLogonTechnologies.Auto
                    cmbWmpTechnology.SelectedIndex = cmbWmpTechnology.FindStringExact("Auto (MFA only)")
                Case PortalLogonTechnologies.Pattern
                    cmbWmpTechnology.SelectedIndex = cmbWmpTechnology.FindStringExact("PINgrid")
                Case PortalLogonTechnologies.Phrase
                    cmbWmpTechnology.SelectedIndex = cmbWmpTechnology.FindStringExact("PINphrase")
                Case PortalLogonTechnologies.Otc
                    cmbWmpTechnology.SelectedIndex = cmbWmpTechnology.FindStringExact("PINpass")
                Case PortalLogonTechnologies.Password
                    cmbWmpTechnology.SelectedIndex = cmbWmpTechnology.FindStringExact("Password")
                Case PortalLogonTechnologies.Windows
                    cmbWmpTechnology.SelectedIndex = cmbWmpTechnology.FindStringExact("Windows Authentication")
            End Select
        Catch ex As Exception
            cmbWmpTechnology.SelectedIndex = 0
        End Try

        chkWmpDevicelessMfa.Checked = (_globalSettings.WmpDevicelessMfa And _licenceManager.HasLicence(LicenceProducts.Mfa))

        ' Setting the controls above raises their change handlers, which mark the page dirty;
        ' clearing the flag here makes a plain load count as unchanged.
        _propertyPage.Dirty = False

        ' No matching entry was found, so the first entry is chosen and the page is left dirty,
        ' which lets applying store the substitute.
        If String.IsNullOrEmpty(cmbSspTechnology.Text) Then
            cmbSspTechnology.SelectedIndex = 0
            _propertyPage.Dirty = True
        End If

        If String.IsNullOrEmpty(cmbWmpTechnology.Text) Then
            cmbWmpTechnology.SelectedIndex = 0
            _propertyPage.Dirty = True
        End If
    End Sub

    ''' <summary>
    ''' Writes the control state back into the settings, saves, then restarts the service.
    ''' Technology is mapped from display text, and any text not listed, including empty, becomes
    ''' Auto.
    ''' </summary>
    Public Sub UpdateData()
        Select Case cmbSspTechnology.Text
            Case "Auto (MFA only)"
                _globalSettings.SspLogonTechnology = PortalLogonTechnologies.Auto
            Case "PINgrid"
                _globalSettings.SspLogonTechnology = PortalLogonTechnologies.Pattern
            Case "PINphrase"
                _globalSettings.SspLogonTechnology = PortalLogonTechnologies.Phrase
            Case "PINpass"
                _globalSettings.SspLogonTechnology = PortalLogonTechnologies.Otc
            Case "Password"
                _globalSettings.SspLogonTechnology = PortalLogonTechnologies.Password
            Case "Windows Authentication"
                _globalSettings.SspLogonTechnology = PortalLogonTechnologies.Windows
            Case Else
                _globalSettings.SspLogonTechnology = PortalLogonTechnologies.Auto
        End Select

        ' True only if the box is both enabled and checked. Example: choosing Password disables
        ' the box, so SspDevicelessMfa is saved as false whatever its tick.
        _globalSettings.SspDevicelessMfa = (chkSspDevicelessMfa.Enabled And chkSspDevicelessMfa.Checked)
        _globalSettings.SspUrl = txtSspUrl.Text

        ' Same text-to-value mapping as above, for the Wmp portal.
        Select Case cmbWmpTechnology.Text
            Case "Auto (MFA only)"
                _globalSettings.WmpLogonTechnology = PortalLogonTechnologies.Auto
            Case "PINgrid"
                _globalSettings.WmpLogonTechnology = PortalLogonTechnologies.Pattern
            Case "PINphrase"
                _globalSettings.WmpLogonTechnology = PortalLogonTechnologies.Phrase
            Case "PINpass"
                _globalSettings.WmpLogonTechnology = PortalLogonTechnologies.Otc
            Case "Password"
                _globalSettings.WmpLogonTechnology = PortalLogonTechnologies.Password
            Case "Windows Authentication"
                _globalSettings.WmpLogonTechnology = PortalLogonTechnologies.Windows
            Case Else
                _globalSettings.WmpLogonTechnology = PortalLogonTechnologies.Auto
        End Select

        _globalSettings.WmpDevicelessMfa = (chkWmpDevicelessMfa.Enabled And chkWmpDevicelessMfa.Checked)

        ' Rebuilt from None on every save so that unticked channels drop out; each ticked box then
        ' adds its value once.
        _globalSettings.SspPasswordReset = SspPasswordResetOptions.None
        If chkSspPasswordResetSms.Checked Then _globalSettings.SspPasswordReset += SspPasswordResetOptions.Sms
        If chkSspPasswordResetEmail.Checked Then _globalSettings.SspPasswordReset += SspPasswordResetOptions.Email

        ' These are saved from Checked alone, whether or not the box is enabled.
        _globalSettings.SspAllowResetAdPassword = chkSspAllowResetAdPassword.Checked
        _globalSettings.SspAllowUnlockMasterAccount = chkSspAllowUnlockMasterAccount.Checked
        _globalSettings.SspUnlockMasterAccountOnPasswordReset = chkSspUnlockMasterAccountOnPasswordReset.Checked
        _globalSettings.SspAllowUpdateMobilePhoneNumber = chkSspAllowMobilePhoneUpdate.Checked
        _globalSettings.SspAllowTokenDeviceChange = chkSspAllowTokenDeviceChange.Checked

        ' Dirty is cleared only when Save succeeds; on failure the error is shown and the page
        ' stays dirty. The service restart below runs in both cases.
        Try
            _globalSettings.Save()
            _propertyPage.Dirty = False
        Catch ex As Exception
            ThreadSafe.MmcMessageBox("An error occurred committing the changes." & vbNewLine & ex.Message, MessageBoxIcon.Error, Me)
        End Try

        RestartService()
    End Sub
#End Region

#Region "Control events"
    ''' <summary>
    ''' Only the dependent box's Enabled state follows this one; its own Checked value is kept and
    ''' still saved by UpdateData.
    ''' </summary>
    Private Sub chkSspAllowUnlockMasterAccount_CheckedChanged(sender As Object, e As EventArgs) Handles chkSspAllowUnlockMasterAccount.CheckedChanged
        chkSspUnlockMasterAccountOnPasswordReset.Enabled = chkSspAllowUnlockMasterAccount.Checked
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkSspAllowResetAdPassword_CheckedChanged(sender As Object, e As EventArgs) Handles chkSspAllowResetAdPassword.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkSspUnlockMasterAccountOnPasswordReset_CheckedChanged(sender As Object, e As EventArgs) Handles chkSspUnlockMasterAccountOnPasswordReset.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkSspAllowMobilePhoneUpdate_CheckedChanged(sender As Object, e As EventArgs) Handles chkSspAllowMobilePhoneUpdate.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkSspAllowTokenDeviceChange_CheckedChanged(sender As Object, e As EventArgs) Handles chkSspAllowTokenDeviceChange.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    ''' <summary>
    ''' Shows or clears the URL error icon as the pointer leaves, without holding focus; blocking is
    ''' done by the Validating handler.
    ''' </summary>
    Private Sub txtSspUrl_MouseLeave(sender As Object, e As EventArgs) Handles txtSspUrl.MouseLeave
        If Uri.IsWellFormedUriString(txtSspUrl.Text, UriKind.Absolute) Then
            erpProvider.SetError(txtSspUrl, "")
        Else
            erpProvider.SetError(txtSspUrl, "Please enter a valid URL")
        End If
    End Sub

    ''' <summary>
    ''' Only a well-formed absolute URL marks the page dirty, so partial or invalid text does not by
    ''' itself count as a change.
    ''' </summary>
    Private Sub txtSspUrl_TextChanged(sender As Object, e As EventArgs) Handles txtSspUrl.TextChanged
        If Uri.IsWellFormedUriString(txtSspUrl.Text, UriKind.Absolute) Then
            _propertyPage.Dirty = True
        End If
    End Sub

    ''' <summary>
    ''' Validated follows only a Validating pass that was not cancelled, so the text is a valid URL
    ''' here and the icon can be cleared.
    ''' </summary>
    Private Sub txtSspUrl_Validated(sender As Object, e As EventArgs) Handles txtSspUrl.Validated
        erpProvider.SetError(txtSspUrl, "")
    End Sub

    ''' <summary>
    ''' Cancelling keeps focus in the box until the text parses as an absolute URL; a bare host name
    ''' without a scheme is rejected. The whole text is selected so it can be retyped.
    ''' </summary>
    Private Sub txtSspUrl_Validating(sender As Object, e As CancelEventArgs) Handles txtSspUrl.Validating
        If Not Uri.IsWellFormedUriString(txtSspUrl.Text, UriKind.Absolute) Then
            e.Cancel = True
            txtSspUrl.Select(0, txtSspUrl.TextLength)
            erpProvider.SetError(txtSspUrl, "Please enter a valid URL")
        End If
    End Sub

    ''' <summary>
    ''' The first three MFA entries enable deviceless MFA when licensed and disable both reset
    ''' channels. Password disables deviceless MFA, enables SMS reset when SMS is on, and enables
    ''' email reset when the first SMTP server is set. Anything else, including the Otc-mapped entry
    ''' and Windows Authentication, disables all three. Disabling does not untick.
    ''' </summary>
    Private Sub cmbSspTechnology_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbSspTechnology.SelectedIndexChanged
        Select Case cmbSspTechnology.Text
            Case "Auto (MFA only)", "PINgrid", "PINphrase"
                chkSspDevicelessMfa.Enabled = _licenceManager.HasLicence(LicenceProducts.Mfa)
                chkSspPasswordResetSms.Enabled = False
                chkSspPasswordResetEmail.Enabled = False
            Case "Password"
                chkSspDevicelessMfa.Enabled = False
                chkSspPasswordResetSms.Enabled = _globalSettings.SMSEnabled
                chkSspPasswordResetEmail.Enabled = Not String.IsNullOrEmpty(_globalSettings.SMTPServer1)
            Case Else
                chkSspDevicelessMfa.Enabled = False
                chkSspPasswordResetSms.Enabled = False
                chkSspPasswordResetEmail.Enabled = False
        End Select

        ' Also fires when RefreshData sets the selection, which is why it clears Dirty afterwards.
        _propertyPage.Dirty = True
    End Sub

    ''' <summary>
    ''' Same rule for the Wmp portal, which has only the deviceless MFA box to toggle.
    ''' </summary>
    Private Sub cmbWmpTechnology_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbWmpTechnology.SelectedIndexChanged
        Select Case cmbWmpTechnology.Text
            Case "Auto (MFA only)", "PINgrid", "PINphrase"
                chkWmpDevicelessMfa.Enabled = _licenceManager.HasLicence(LicenceProducts.Mfa)
            Case "Password"
                chkWmpDevicelessMfa.Enabled = False
            Case Else
                chkWmpDevicelessMfa.Enabled = False
        End Select

        _propertyPage.Dirty = True
    End Sub

    Private Sub chkSspDevicelessMfa_CheckedChanged(sender As Object, e As EventArgs) Handles chkSspDevicelessMfa.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkWmpDevicelessMfa_CheckedChanged(sender As Object, e As EventArgs) Handles chkWmpDevicelessMfa.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkSspPasswordResetSms_CheckedChanged(sender As Object, e As EventArgs) Handles chkSspPasswordResetSms.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkSspPasswordResetEmail_CheckedChanged(sender As Object, e As EventArgs) Handles chkSspPasswordResetEmail.CheckedChanged
        _propertyPage.Dirty = True
    End Sub
#End Region

#Region "Private subs"
    ''' <summary>
    ''' Stops the service if it is running, then starts it if it is stopped, waiting up to 15
    ''' seconds for each change. WaitForStatus refreshes Status, so the second check sees the result
    ''' of the stop. It throws on timeout, which the catch reports. A service in any other state,
    ''' such as StartPending, is left alone.
    ''' </summary>
    Private Sub RestartService()
        Try
            Using service = New ServiceController("AuthenticationServerService")
                If service.Status = ServiceControllerStatus.Running Then
                    service.Stop()
                    service.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(15))
                End If

                If service.Status = ServiceControllerStatus.Stopped Then
                    service.Start()
                    service.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(15))
                End If
            End Using
        Catch ex As Exception
            ThreadSafe.MmcMessageBox($"The {EventLogs.FenrirexServerService} failed to restart automatically. Error: {ex.Message}{vbNewLine}Please check the service status and Event Log for further information.", MessageBoxIcon.Error, "Fenrirex Licence Manager", Me)
        End Try
    End Sub
#End Region
End Class
