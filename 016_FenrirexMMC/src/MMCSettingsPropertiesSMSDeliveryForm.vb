' Edits the SMS delivery part of the global settings on an MMC property page, with one SMSprovider
' instance carrying values between the controls and storage. RefreshData loads the first stored
' provider string, the hourly send limit and the default country code into the controls.
' UpdateData writes the controls back into that provider, stores it as the only providers entry
' and saves. Change handlers mark the parent page dirty and turn off the test button until the
' next load or save. The provider combo handler turns controls on or off from the chosen
' provider's capabilities.
Imports Fenrirex.Core.SMS
Imports Fenrirex.Core

Public Class MMCSettingsPropertiesSMSDeliveryForm

    ''' <summary>
    ''' Owning property page; only its Dirty flag is used here.
    ''' </summary>
    Private _propertyPage As FenrirexSettingsPropertiesSMSDelivery
    Private _globalSettings As GlobalSettings
    ''' <summary>
    ''' Shared by RefreshData and UpdateData, so values loaded in one are the base for the other; it
    ''' also supplies provider names and regions.
    ''' </summary>
    Private sms As New SMSprovider

    ' Built-in designer constructor
    Public Sub New(parentPropertyPage As FenrirexSettingsPropertiesSMSDelivery, globalsettings As GlobalSettings)

        ' The provider list is filled once here, so RefreshData only needs to set the combo's
        ' text.
        MyBase.New()

        InitializeComponent()

        ' Pass the GlobalSettings Object
        _globalSettings = globalsettings

        ' Add all of the SMS Provider Names
        cmbProvider.Items.AddRange(sms.GetProviderNames())

        _propertyPage = parentPropertyPage
    End Sub

    Public Sub RefreshData()

        ' Bounds come before Value because a stored limit outside 1 to 60 makes the Value setter
        ' throw. For example, a stored 100 is caught below and becomes 5.
        nudSMSMessagesPerHour.Minimum = 1
        nudSMSMessagesPerHour.Maximum = 60

        ' Bind the Server Settings to the GUI
        Try
            nudSMSMessagesPerHour.Value = _globalSettings.SMSSendLimit
        Catch ex As Exception
            nudSMSMessagesPerHour.Value = 5
        End Try

        ' With no stored provider, Disabled is shown and the page is marked dirty, so applying
        ' stores a Disabled entry.
        If _globalSettings.SMSProviders Is Nothing OrElse _globalSettings.SMSProviders.Length = 0 Then
            sms.ID = SMSprovider.ProviderIDs.Disabled
            cmbProvider.Text = sms.ProviderName
            txtSMSUsername.Enabled = False
            txtSMSPassword.Enabled = False
            chkUseSSL.Enabled = sms.SupportsSSL()
            chkOverwritePrevious.Enabled = sms.SupportsOverwriteMessage()
            chkEnableFlash.Enabled = sms.SupportsFlash()
            txtFromInfo.Enabled = sms.SupportsFromInfo()
            cmdSendTestSMS.Enabled = False

            ' Mark the form as dirty
            _propertyPage.Dirty = True
        Else
            ' Load the SMS Settings (Note: This is an array.. so we pick first provider with index zero)
            sms.Load(_globalSettings.SMSProviders(0))

            ' These assignments raise the change handlers, which disable the test button and set
            ' Dirty. That is why the button and the Dirty flag are set only after all fields.
            cmbProvider.Text = sms.ProviderName
            txtSMSUsername.Text = sms.Username
            txtSMSPassword.Text = sms.Password
            ' Username and rate stay editable unless the shown name equals the Disabled provider's
            ' name.
            txtSMSUsername.Enabled = cmbProvider.Text <> sms.IdToName(SMSprovider.ProviderIDs.Disabled)
            txtSMSPassword.Enabled = sms.SupportsPassword()
            nudSMSMessagesPerHour.Enabled = cmbProvider.Text <> sms.IdToName(SMSprovider.ProviderIDs.Disabled)
            ' A provider that requires SSL forces the box checked and locked. One that only
            ' supports SSL restores the stored choice. Otherwise the box is cleared and locked.
            If sms.RequiresSSL Then
                chkUseSSL.Checked = True
                chkUseSSL.Enabled = False
            ElseIf sms.SupportsSSL() Then
                chkUseSSL.Enabled = True
                chkUseSSL.Checked = sms.UseSSL
            Else
                chkUseSSL.Checked = False
                chkUseSSL.Enabled = False
            End If
            chkOverwritePrevious.Enabled = sms.SupportsOverwriteMessage()
            chkEnableFlash.Enabled = sms.SupportsFlash()
            txtFromInfo.Enabled = sms.SupportsFromInfo()

            chkOverwritePrevious.Checked = sms.OverwriteMessage
            chkEnableFlash.Checked = sms.EnableFlash
            txtFromInfo.Text = sms.FromInfo
            cmdSendTestSMS.Enabled = True

            ' Mark the form as clean since we just loaded settings
            _propertyPage.Dirty = False
        End If

        ' Set the tooltip for the Default Country Code
        tipDefaultCountyCode.SetToolTip(cmbDefaultCountryCode, sms.TipDefaultCountryCode())

        ' "None" is put at index 0, ahead of the regions.
        cmbDefaultCountryCode.Items.AddRange(sms.GetInternationalRegions)
        cmbDefaultCountryCode.Items.Insert(0, "None")
        ' An empty stored code falls back to the local dialing region.
        If String.IsNullOrEmpty(_globalSettings.SMSDefaultCountryCode) Then
            cmbDefaultCountryCode.Text = sms.GetLocalDialingRegion
        Else
            cmbDefaultCountryCode.Text = _globalSettings.SMSDefaultCountryCode
        End If


    End Sub

    Public Sub UpdateData()
        ' The provider ID is found from the name shown in the combo.
        sms.ID = SMSprovider.NameToID(cmbProvider.Text)
        sms.Username = txtSMSUsername.Text
        sms.Password = txtSMSPassword.Text
        sms.UseSSL = chkUseSSL.Checked
        sms.OverwriteMessage = chkOverwritePrevious.Checked
        sms.EnableFlash = chkEnableFlash.Checked
        sms.FromInfo = txtFromInfo.Text

        ' The control's Decimal value is already held to 1 to 60 by its bounds.
        _globalSettings.SMSSendLimit = Convert.ToInt32(nudSMSMessagesPerHour.Value)
        ' The combo text is stored as shown, including "None".
        _globalSettings.SMSDefaultCountryCode = cmbDefaultCountryCode.Text

        ' Handles the GlobalSetting.SMSProviders as Array
        Dim smsProviderArray As New List(Of String)
        ' A one-element array replaces the stored array, so entries past index 0 are dropped on
        ' save.
        smsProviderArray.Add(sms.Save)
        _globalSettings.SMSProviders = smsProviderArray.ToArray

        ' If the save fails, the test button and the Dirty flag are left as they were, and only a
        ' message is shown.
        Try
            ' Save the settings
            _globalSettings.Save()
            cmdSendTestSMS.Enabled = True
            ' Mark the form as clean
            _propertyPage.Dirty = False
        Catch ex As Exception
            ThreadSafe.MmcMessageBox("An error occurred committing the changes." + vbCrLf + ex.Message,
                       MessageBoxIcon.Error, Me)
            Return
        End Try

    End Sub

    Private Sub cmbProvider_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbProvider.SelectedIndexChanged

        ' A throwaway provider is used so the loaded sms object changes only when UpdateData runs.
        Dim tempSMSprovider As New SMSprovider
        tempSMSprovider.ID = SMSprovider.NameToID(cmbProvider.Text)

        ' Check for a disabled provider
        Dim enabled As Boolean = tempSMSprovider.ID <> SMSprovider.ProviderIDs.Disabled
        ' Disabled turns off username, website link, country code and rate together.
        txtSMSUsername.Enabled = enabled
        lnkWebSite.Enabled = enabled
        cmbDefaultCountryCode.Enabled = enabled
        nudSMSMessagesPerHour.Enabled = enabled

        ' Set the username tooltip
        tipUsername.SetToolTip(txtSMSUsername, tempSMSprovider.TipUsername())

        ' Set the From Info tooltip
        tipFromInfo.SetToolTip(txtFromInfo, tempSMSprovider.TipFromInfo())

        If tempSMSprovider.RequiresSSL Then
            chkUseSSL.Checked = True
            chkUseSSL.Enabled = False
        ElseIf tempSMSprovider.SupportsSSL() Then
            ' When SSL is only supported, the checked state is kept from before.
            chkUseSSL.Enabled = True
        Else
            chkUseSSL.Checked = False
            chkUseSSL.Enabled = False
        End If

        txtSMSPassword.Enabled = tempSMSprovider.SupportsPassword()
        chkOverwritePrevious.Enabled = tempSMSprovider.SupportsOverwriteMessage()
        chkEnableFlash.Enabled = tempSMSprovider.SupportsFlash()
        txtFromInfo.Enabled = tempSMSprovider.SupportsFromInfo()
        cmdSendTestSMS.Enabled = False
        _propertyPage.Dirty = True
    End Sub

    ''' <summary>
    ''' Each edit handler below follows the same pattern: the test button stays off until UpdateData
    ''' saves or RefreshData reloads.
    ''' </summary>
    Private Sub txtSMSUsername_TextChanged(sender As Object, e As EventArgs) Handles txtSMSUsername.TextChanged
        cmdSendTestSMS.Enabled = False
        _propertyPage.Dirty = True
    End Sub

    Private Sub txtSMSPassword_TextChanged(sender As Object, e As EventArgs) Handles txtSMSPassword.TextChanged
        cmdSendTestSMS.Enabled = False
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkSMTPEnableSSL_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseSSL.CheckedChanged
        cmdSendTestSMS.Enabled = False
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkOverwritePrevious_CheckedChanged(sender As Object, e As EventArgs) Handles chkOverwritePrevious.CheckedChanged
        cmdSendTestSMS.Enabled = False
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkEnableFlash_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnableFlash.CheckedChanged
        cmdSendTestSMS.Enabled = False
        _propertyPage.Dirty = True
    End Sub

    Private Sub txtFromInfo_TextChanged(sender As Object, e As EventArgs) Handles txtFromInfo.TextChanged
        cmdSendTestSMS.Enabled = False
        _propertyPage.Dirty = True
    End Sub

    Private Sub nudSMSMessagesPerHour_ValueChanged(sender As Object, e As EventArgs) Handles nudSMSMessagesPerHour.ValueChanged
        cmdSendTestSMS.Enabled = False
        _propertyPage.Dirty = True
    End Sub

    Private Sub cmbDefaultCountryCode_SelectedIndexChanged(sender As ComboBox, e As EventArgs) Handles cmbDefaultCountryCode.SelectedIndexChanged
        ' Check if the focus was set to the ComboBox then changes are made
        If sender.Focused Then
            cmdSendTestSMS.Enabled = False
            _propertyPage.Dirty = True
        End If
    End Sub

    Private Sub lnkWebSite_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkWebSite.LinkClicked
        ' Compares with the literal "Disabled" rather than going through IdToName.
        If Not cmbProvider.Text = "Disabled" Then
            Dim appArgs As String = "https://downloads.vendor.example/redirector/smsredirect.html?id="
            ' The numeric provider ID becomes the query value.
            appArgs = appArgs & CInt(SMSprovider.NameToID(cmbProvider.Text)).ToString

            Try
                Dim wb As New System.Diagnostics.Process
                ' A URL used as FileName relies on shell execution to open it in the default
                ' handler.
                wb.StartInfo.FileName = appArgs
                wb.StartInfo.WindowStyle = ProcessWindowStyle.Maximized
                wb.Start()
                ' Close frees the Process object; it does not close the browser.
                wb.Close()
            Catch ex As Exception
                ThreadSafe.MmcMessageBox("Unable to load web browser or web site." + vbCrLf + ex.Message,
                       MessageBoxIcon.Warning, Me)
            End Try
        End If
    End Sub


    Private Sub cmdSendTestSMS_Click(sender As Object, e As EventArgs) Handles cmdSendTestSMS.Click
        ' InputBox returns an empty string on cancel, which the check below treats as no number.
        Dim dstNumber As String = InputBox("Enter the phone number to send the test SMS message to:", "Fenrirex SMS Test")
        If String.IsNullOrEmpty(dstNumber) Then
            ThreadSafe.MmcMessageBox("SMS message was not sent as no destination number was provided.",
                   MessageBoxIcon.Warning, "Fenrirex SMS Test", Me)
            Return
        End If

        Try
            Dim msg As New Fenrirex.Core.Message
            msg.DeliveryMethod = DeliveryMethods.SMS
            msg.SendTo = dstNumber
            ' The body names the provider and the local date and time, so each test message can be
            ' told apart.
            msg.Body = "Fenrirex test via " & cmbProvider.Text & " on " & Now.ToShortDateString & " at " & Now.ToLongTimeString & "."
            msg.SendMessage()
            msg.Clear()
            ThreadSafe.MmcMessageBox("SMS message sent to " & dstNumber, MessageBoxIcon.Information, "Fenrirex SMS Test", Me)
        Catch ex As Exception
            ThreadSafe.MmcMessageBox("SMS message could not be be sent. " & ex.Message,
                   MessageBoxIcon.Error, "Fenrirex SMS Test", Me)
        End Try
    End Sub
End Class
