' Displays and edits the server certificate and an optional trusted root certificate held in the
' shared settings object, on a property page whose Dirty flag tracks unsaved changes. RefreshData
' fills the page from the settings, and UpdateData writes the trusted-root choice back and saves.
' The server certificate changes only through the wizard, which saves it itself, so the page
' reloads the settings afterwards. The trusted root is picked from the machine's Root store and
' stored as a Base64 string. The checkbox handler both fills the root fields and enables or
' disables them, so it must run after any change to the checkbox state.
Imports System.Security.Cryptography.X509Certificates
Public Class MMCSettingsPropertiesCertificates

    ''' <summary>
    ''' Owning property page; only its Dirty flag is used, set on edits and cleared after a
    ''' successful save.
    ''' </summary>
    Dim _propertyPage As FenrirexSettingsPropertiesCertificates
    ''' <summary>
    ''' Settings object read and written by every handler; cmdChange_Click replaces it with a fresh,
    ''' uncached copy.
    ''' </summary>
    Dim _globalSettings As Core.GlobalSettings

    Public Sub New(ByVal parentPropertyPage As FenrirexSettingsPropertiesCertificates, ByVal globalsettings As Core.GlobalSettings)
        InitializeComponent()
        _globalSettings = globalsettings
        _propertyPage = parentPropertyPage
    End Sub

    ''' <summary>
    ''' Clears the server-certificate fields so a failed parse leaves them blank rather than showing
    ''' stale values.
    ''' </summary>
    Public Sub RefreshData()
        txtFriendlyName.Text = String.Empty
        txtSubjectName.Text = String.Empty
        txtThumbprint.Text = String.Empty
        txtExpiryDate.Text = String.Empty
        ' The checkbox mirrors whether a root certificate is stored, so the dirty check in the
        ' handler cannot fire during a refresh.
        chkSpecifyFenrirexServerTrustedRootCertificate.Checked = Not String.IsNullOrEmpty(_globalSettings.FenrirexServerTrustedRootCertificate)
        ' Called directly because setting Checked to its current value raises no CheckedChanged,
        ' which would leave the root fields unfilled; if the value did change, the handler runs
        ' twice with the same result.
        chkSpecifyFenrirexServerTrustedRootCertificate_CheckedChanged(Nothing, Nothing)

        If Not String.IsNullOrEmpty(_globalSettings.FenrirexServerCertificate) Then
            Using a As New AsymmetricCrypto
                Try
                    a.FromBase64Cert(_globalSettings.FenrirexServerCertificate)
                    txtFriendlyName.Text = a.Certificate.FriendlyName
                    txtSubjectName.Text = a.Certificate.Subject
                    txtThumbprint.Text = a.Certificate.Thumbprint
                    txtExpiryDate.Text = a.Certificate.GetExpirationDateString
                Catch ex As Exception
                    ThreadSafe.MmcMessageBox(String.Format("Error loading Fenrirex Server Certificate.{0}{1}", vbNewLine, ex.Message), MessageBoxIcon.Error, "Certificate Error", Me)
                End Try

                ' Kept in its own Try so the store reload is still attempted, and reported
                ' separately as a missing private key, even when displaying the parsed certificate
                ' failed.
                Try
                    a.ReloadCertificateFromStore()
                Catch ex As Exception
                    ThreadSafe.MmcMessageBox(String.Format("Error loading Fenrirex Server Certificate Private Key.{0}Please ensure the certificate with Private Key is installed on this server.{0}{0}{1}", vbNewLine, ex.Message), MessageBoxIcon.Error, "Certificate Error", Me)
                End Try
            End Using
        End If
    End Sub


    ''' <summary>
    ''' Dirty is cleared only after Save returns, so a failed save leaves the page marked as
    ''' changed.
    ''' </summary>
    Public Sub UpdateData()
        Try
            ' Unchecking the box is the only way to remove a stored root certificate; the value is
            ' cleared here just before saving.
            If Not chkSpecifyFenrirexServerTrustedRootCertificate.Checked Then
                _globalSettings.FenrirexServerTrustedRootCertificate = String.Empty
            End If
            _globalSettings.Save()
            _propertyPage.Dirty = False
        Catch ex As Exception
            ThreadSafe.MmcMessageBox(String.Format("An error occurred committing the changes.{0}{1}", vbNewLine, ex.Message), MessageBoxIcon.Error, Me)
        End Try

    End Sub

    ''' <summary>
    ''' Parse errors in the stored root are swallowed, leaving the root fields blank but still
    ''' enabled.
    ''' </summary>
    Private Sub chkSpecifyFenrirexServerTrustedRootCertificate_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkSpecifyFenrirexServerTrustedRootCertificate.CheckedChanged

        txtFriendlyNameRoot.Text = String.Empty
        txtSubjectNameRoot.Text = String.Empty
        txtThumbprintRoot.Text = String.Empty
        txtExpiryDateRoot.Text = String.Empty

        If chkSpecifyFenrirexServerTrustedRootCertificate.Checked Then

            If Not String.IsNullOrEmpty(_globalSettings.FenrirexServerTrustedRootCertificate) Then
                Using a As New AsymmetricCrypto
                    Try
                        a.FromBase64Cert(_globalSettings.FenrirexServerTrustedRootCertificate)
                        txtFriendlyNameRoot.Text = a.Certificate.FriendlyName
                        txtSubjectNameRoot.Text = a.Certificate.Subject
                        txtThumbprintRoot.Text = a.Certificate.Thumbprint
                        txtExpiryDateRoot.Text = a.Certificate.GetExpirationDateString

                    Catch ex As Exception
                    End Try
                End Using
            End If

            txtFriendlyNameRoot.Enabled = True
            txtSubjectNameRoot.Enabled = True
            txtThumbprintRoot.Enabled = True
            txtExpiryDateRoot.Enabled = True
            lblFriendlyNameRoot.Enabled = True
            lblSubjectNameRoot.Enabled = True
            lblThumbprintRoot.Enabled = True
            lblExpiryDateRoot.Enabled = True
            llbCertInfoRoot.Enabled = True
            cmdTrustedRootCertBrowse.Enabled = True
        Else
            txtFriendlyNameRoot.Enabled = False
            txtSubjectNameRoot.Enabled = False
            txtThumbprintRoot.Enabled = False
            txtExpiryDateRoot.Enabled = False
            lblFriendlyNameRoot.Enabled = False
            lblSubjectNameRoot.Enabled = False
            lblThumbprintRoot.Enabled = False
            lblExpiryDateRoot.Enabled = False
            llbCertInfoRoot.Enabled = False
            cmdTrustedRootCertBrowse.Enabled = False
        End If

        ' Marks the page dirty when unchecking would discard a stored root; for example, with a
        ' root stored and the box unchecked, Dirty becomes True and the next UpdateData clears the
        ' value.
        If Not String.IsNullOrEmpty(_globalSettings.FenrirexServerTrustedRootCertificate) And Not chkSpecifyFenrirexServerTrustedRootCertificate.Checked Then
            _propertyPage.Dirty = True
        End If

    End Sub

    ''' <summary>
    ''' The wizard writes the new certificate to saved settings, so the page re-reads them without
    ''' the cache and then shows the certificate from the fresh copy.
    ''' </summary>
    Private Sub cmdChange_Click(sender As System.Object, e As System.EventArgs) Handles cmdChange.Click
        Try
            Dim w As New CertificateWizard
            w.ApplicationProductName = "Fenrirex Server Certificate Configuration Wizard"
            w.ShowDialog()
            _globalSettings = Core.Singleton.Instance.GetGlobalSettingsNoCache
        Catch ex As Exception
            ' Shows the inner exception's message when one exists, since it usually holds the
            ' underlying cause.
            ThreadSafe.MmcMessageBox(String.Format("An error occurred while running the Fenrirex Server Certificate Configuration Wizard.{0}{1}", vbNewLine, If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message)), MessageBoxIcon.Hand, "Fenrirex Server Certificate Configuration Wizard", Me)
            ' Leaves the existing fields untouched when the wizard fails.
            Exit Sub
        End Try

        If Not String.IsNullOrEmpty(_globalSettings.FenrirexServerCertificate) Then
            Using a As New AsymmetricCrypto
                Try
                    a.FromBase64Cert(_globalSettings.FenrirexServerCertificate)
                    txtFriendlyName.Text = a.Certificate.FriendlyName
                    txtSubjectName.Text = a.Certificate.Subject
                    txtThumbprint.Text = a.Certificate.Thumbprint
                    txtExpiryDate.Text = a.Certificate.GetExpirationDateString
                Catch ex As Exception
                    ThreadSafe.MmcMessageBox(String.Format("An error occured loading the selected certificate, please select an alternative.{0}{1}", vbNewLine, ex.Message), MessageBoxIcon.Error, "Certificate Error", Me)
                End Try
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick a certificate from the Root store and stores it as Base64 of
    ''' X509ContentType.Cert, which carries no private key.
    ''' </summary>
    Private Sub cmdTrustedRootCertBrowse_Click(sender As System.Object, e As System.EventArgs) Handles cmdTrustedRootCertBrowse.Click

        Using a As New AsymmetricCrypto
            Try
                a.FromUI(StoreName.Root, "Certificate Selection", "Select Certificate to be the trusted root.")
                _globalSettings.FenrirexServerTrustedRootCertificate = a.GetBase64Cert(X509ContentType.Cert)
                ' Set before the display fields, so a failure while reading the certificate's
                ' properties still leaves the new value marked for saving.
                _propertyPage.Dirty = True
                txtFriendlyNameRoot.Text = a.Certificate.FriendlyName
                txtSubjectNameRoot.Text = a.Certificate.Subject
                txtThumbprintRoot.Text = a.Certificate.Thumbprint
                txtExpiryDateRoot.Text = a.Certificate.GetExpirationDateString
            Catch ex As Exception
                ThreadSafe.MmcMessageBox("An error occured loading the selected certificate, please select an alternative." & vbNewLine & ex.Message, MessageBoxIcon.Error, "Certificate Error", Me)
            End Try
        End Using
    End Sub


    ''' <summary>
    ''' Re-reads the certificate from the store before showing it, so a store failure is reported
    ''' instead of showing the certificate without its store entry.
    ''' </summary>
    Private Sub llbCertInfo_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llbCertInfo.LinkClicked
        If Not String.IsNullOrEmpty(_globalSettings.FenrirexServerCertificate) Then
            Using a As New AsymmetricCrypto
                Try
                    a.FromBase64Cert(_globalSettings.FenrirexServerCertificate)

                    a.ReloadCertificateFromStore()
                    a.ShowCertificateUI()
                Catch ex As Exception
                    ThreadSafe.MmcMessageBox("An error occured loading the stored certificate, please install a new certificate." & vbNewLine & ex.Message, MessageBoxIcon.Exclamation, "Certificate Error", Me)
                End Try
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Works like the server-certificate link, but for the stored trusted root; it is disabled
    ''' while the checkbox is unchecked.
    ''' </summary>
    Private Sub llbCertInfoRoot_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llbCertInfoRoot.LinkClicked
        If Not String.IsNullOrEmpty(_globalSettings.FenrirexServerTrustedRootCertificate) Then
            Using a As New AsymmetricCrypto
                Try
                    a.FromBase64Cert(_globalSettings.FenrirexServerTrustedRootCertificate)
                    a.ReloadCertificateFromStore()
                    a.ShowCertificateUI()
                Catch ex As Exception
                    ThreadSafe.MmcMessageBox("An error occured loading the stored certificate, please install a new certificate." & vbNewLine & ex.Message, MessageBoxIcon.Exclamation, "Certificate Error", Me)
                End Try
            End Using
        End If
    End Sub


End Class
