Imports Fenrirex.Core

''' <summary>
''' User control behind the authenticator app property page. It edits the GlobalSettings instance it
''' is given and reports edits through the parent page's Dirty flag.
''' </summary>
Public Class MMCSettingsPropertiesAuthenticatorAppForm
    ''' <summary>
    ''' Variable holding the reference to the parent Property page
    ''' </summary>
    ''' <remarks></remarks>
    Private _propertyPage As FenrirexSettingsPropertiesAuthenticatorApp
    ''' <summary>
    ''' Variable holding the globale settings
    ''' </summary>
    ''' <remarks></remarks>
    Private _globalSettings As Core.GlobalSettings


    ''' <summary>
    ''' Creates an instance of MMCSettingsPropertiesAuthenticatorAppForm
    ''' </summary>
    ''' <param name="parentPropertyPage">
    ''' Specifies the 
    '''  <see cref="Fenrirex.MMC.FenrirexSettingsPropertiesAuthenticatorApp">FenrirexSettingsPropertiesAuthenticatorApp</see> 
    ''' that serves as a holder for this user interface.
    ''' </param>
    ''' <param name="globalsettings">Specifies the <see cref="Core.GlobalSettings">GlobalSettings</see> instance that is being edited.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal parentPropertyPage As FenrirexSettingsPropertiesAuthenticatorApp, ByVal globalsettings As Core.GlobalSettings)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _globalSettings = globalsettings
        _propertyPage = parentPropertyPage


    End Sub

    ''' <summary>
    ''' Refreshes the data in the property page.
    ''' </summary>
    ''' <remarks>
    ''' Commits the current global settings values to the form.
    ''' </remarks>
    Public Sub RefreshData()

        txtLogoUrl.Text = _globalSettings.AppLogoUrl
        txtLogoDescription.Text = _globalSettings.AppLogoDescription


        chkBiometrics.Checked = _globalSettings.AppUseBiometrics
        chkOtpCopyPaste.Checked = _globalSettings.AppOtpCopyPaste
        chkTransactionValidation.Checked = _globalSettings.AppTransactionValidation

        ' Filling the controls above raises their changed handlers, which set Dirty, so it is
        ' reset last to keep a load from counting as an edit.
        _propertyPage.Dirty = False
    End Sub

    ''' <summary>
    ''' Updates the data from the property page.
    ''' </summary>
    ''' <remarks>
    ''' Writes the form values to the global settings and saves them.
    ''' </remarks>
    Public Sub UpdateData()
        _globalSettings.AppLogoUrl = txtLogoUrl.Text
        _globalSettings.AppLogoDescription = txtLogoDescription.Text

        _globalSettings.AppUseBiometrics = chkBiometrics.Checked
        _globalSettings.AppOtpCopyPaste = chkOtpCopyPaste.Checked
        _globalSettings.AppTransactionValidation = chkTransactionValidation.Checked

        Try
            _globalSettings.Save()
            ' Dirty is cleared only after a successful save. If Save throws, the page stays dirty
            ' and the settings object already holds the form values.
            _propertyPage.Dirty = False
        Catch ex As Exception
            ThreadSafe.MmcMessageBox("An error occurred committing the changes." & vbCrLf & ex.Message, MessageBoxIcon.Error, Me)
        End Try

    End Sub


    Private Sub chkBiometrics_CheckedChanged(sender As Object, e As EventArgs) Handles chkBiometrics.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkOtpCopyPaste_CheckedChanged(sender As Object, e As EventArgs) Handles chkOtpCopyPaste.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkTransactionValidation_CheckedChanged(sender As Object, e As EventArgs) Handles chkTransactionValidation.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub txtLogoUrl_TextChanged(sender As Object, e As EventArgs) Handles txtLogoUrl.TextChanged
        ' An empty field or a well-formed absolute URL marks the page dirty. Typing a partial
        ' address does not.
        If txtLogoUrl.TextLength = 0 OrElse Uri.IsWellFormedUriString(txtLogoUrl.Text, UriKind.Absolute) Then
            _propertyPage.Dirty = True
        End If
    End Sub

    Private Sub txtLogoUrl_MouseLeave(sender As Object, e As EventArgs) Handles txtLogoUrl.MouseLeave
        ' This is a hover hint only. With empty text, any existing error is left as it is.
        If txtLogoUrl.TextLength > 0 Then
            If Uri.IsWellFormedUriString(txtLogoUrl.Text, UriKind.Absolute) Then
                erpProvider.SetError(txtLogoUrl, "")
            Else
                erpProvider.SetError(txtLogoUrl, "Please enter a valid URL")
            End If
        End If
    End Sub


    Private Sub txtLogoUrl_Validated(sender As Object, e As EventArgs) Handles txtLogoUrl.Validated
        ' Validated runs only when Validating did not cancel, so the text is empty or a valid URL
        ' here.
        erpProvider.SetError(txtLogoUrl, "")

    End Sub

    Private Sub txtSSPURL_Validating(sender As Object, e As ComponentModel.CancelEventArgs) Handles txtLogoUrl.Validating
        ' An empty URL is allowed. A non-empty malformed one keeps focus in the box, with its text
        ' selected for retyping.
        If txtLogoUrl.TextLength > 0 AndAlso Not Uri.IsWellFormedUriString(txtLogoUrl.Text, UriKind.Absolute) Then
            e.Cancel = True
            txtLogoUrl.Select(0, txtLogoUrl.TextLength)
            erpProvider.SetError(txtLogoUrl, "Please enter a valid URL")
        End If
    End Sub

    Private Sub txtLogoDescription_TextChanged(sender As Object, e As EventArgs) Handles txtLogoDescription.TextChanged
        _propertyPage.Dirty = True
    End Sub

  
End Class
