' A Windows Forms wizard that replaces the server certificate protecting stored secrets and moves
' existing encrypted data onto the new certificate. On load it reads the global settings and
' decodes any stored certificate into _oldCrypto. The user then picks a replacement, which goes
' into _newCrypto. Navigation runs through _currentPage and the _skipPageN flags, which
' cmdNext_Click and cmbBack_Click read before calling ActivatePage, and ActivatePage hands off to
' DoPageWork. Reaching page 11 starts DoWork on a background thread. It re-encrypts each user's
' vault value, swaps the certificate in the hash and key databases, re-secures the global
' symmetric key and saves the settings, updating the UI only through ThreadSafe helpers.
Option Explicit On 

Imports System.Threading
Imports DSInternals.Replication
Imports Fenrirex.Core
Imports System.ComponentModel
Imports System.Security.Cryptography.X509Certificates

Public Class CertificateWizard
    ''' <summary>
    ''' Log writer obtained once per form; DoWork writes its detailed trace here alongside the
    ''' shorter on-screen progress text.
    ''' </summary>
    Private _log As Object = Singleton.Instance().GetLogfile("CertificateWizard-{0}", False)

#Region "Public Properties"

    Private _FinishedWizard As Boolean
    ''' <summary>
    ''' Set to True only when DoPageWork reaches page 12, so after the form closes it tells a
    ''' completed run apart from a cancelled one; the Closing handler also reads it to skip the
    ''' confirmation prompt.
    ''' </summary>
    Public ReadOnly Property FinishedWizard() As Boolean
        Get
            Return _FinishedWizard
        End Get
    End Property

    ''' <summary>
    ''' Used as the window title and in messages. It defaults to "Fenrirex Wizard" on load when
    ''' empty.
    ''' </summary>
    Public ApplicationProductName As String


#End Region

#Region "Private Variables"

    ''' <summary>
    ''' Page index from 1 to 12; pages 1 to 11 have panels, and moving to 12 makes DoPageWork close
    ''' the form.
    ''' </summary>
    Private _currentPage As Integer = 1
    ''' <summary>
    ''' When True, the Closing handler does nothing, so the form closes without any prompt.
    ''' </summary>
    Private _closeNowFlag As Boolean
    ''' <summary>
    ''' Each _skipPageN flag makes cmdNext_Click and cmbBack_Click step over page N; pages 1, 11 and
    ''' 12 have no flag and can never be skipped.
    ''' </summary>
    Private _skipPage2 As Boolean
    Private _skipPage3 As Boolean
    Private _skipPage4 As Boolean
    Private _skipPage5 As Boolean
    Private _skipPage6 As Boolean
    Private _skipPage7 As Boolean
    Private _skipPage8 As Boolean
    Private _skipPage9 As Boolean
    Private _skipPage10 As Boolean

    ''' <summary>
    ''' Read on load and edited in memory by page 2 and DoWork; changes persist only when DoWork
    ''' calls Save at its end.
    ''' </summary>
    Private _globalSettings As Core.GlobalSettings

    ''' <summary>
    ''' Holds the certificate currently stored in the settings; it has no Certificate when none is
    ''' stored, and page 2 replaces it with a fresh empty instance if the user discards a key-less
    ''' certificate.
    ''' </summary>
    Private _oldCrypto As AsymmetricCrypto
    ''' <summary>
    ''' Starts empty, so page 3 keeps Next disabled; cmdSelect_Click replaces it only after the
    ''' chosen certificate passes the duplicate check.
    ''' </summary>
    Private _newCrypto As AsymmetricCrypto

#End Region

    Private Sub frmWizard_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Defaulting here matters because the name appears in the title, the welcome text, the
        ' progress log and the event log entry.
        If String.IsNullOrEmpty(ApplicationProductName) Then
            ApplicationProductName = "Fenrirex Wizard"
        End If
        Me.Text = ApplicationProductName
        ' Panels and buttons must be laid out before the first page is shown.
        InitSizes()
        cmdCancel.Enabled = True

        ' This copy is the one DoWork later modifies and saves, so every edit made by the wizard
        ' goes through it.
        _globalSettings = Singleton.Instance().GetGlobalSettingsNoCache()

        _oldCrypto = New AsymmetricCrypto()
        _newCrypto = New AsymmetricCrypto()

        ' With no stored certificate there is nothing to show or confirm, so pages 2 and 4 are
        ' skipped and the flow runs 1, 3, 11; with one stored it runs 1, 2, 3, 4, 11.
        If String.IsNullOrEmpty(_globalSettings.FenrirexServerCertificate) Then
            _skipPage2 = True
            _skipPage4 = True
        Else
            _skipPage2 = False
            _skipPage4 = False

            'Load the certificate...
            Try
                ' If decoding fails, the fields are cleared and a warning is shown, but page 2 is
                ' still visited and retries through ReloadCertificateFromStore.
                Me._oldCrypto.FromBase64Cert(_globalSettings.FenrirexServerCertificate)
                Me.txtFriendlyNameOld.Text = Me._oldCrypto.Certificate.FriendlyName
                Me.txtSubjectNameOld.Text = Me._oldCrypto.Certificate.Subject
                Me.txtThumbprintOld.Text = Me._oldCrypto.Certificate.Thumbprint
                Me.txtPrivateKeyOld.Text = String.Empty

            Catch ex As Exception
                Me.txtFriendlyNameOld.Text = String.Empty
                Me.txtSubjectNameOld.Text = String.Empty
                Me.txtThumbprintOld.Text = String.Empty
                Me.txtPrivateKeyOld.Text = String.Empty
                ThreadSafe.MmcMessageBox(String.Format("An error occured loading the stored certificate.{0}{1}", vbCrLf, ex.Message), MessageBoxIcon.Exclamation, "Certificate Error", Me)
            End Try
        End If

        Me.txtFriendlyName.Text = String.Empty
        Me.txtSubjectName.Text = String.Empty
        Me.txtThumbprint.Text = String.Empty
        Me.txtPrivateKey.Text = String.Empty
        ' Page 3 is never skipped, because a new certificate must always be chosen.
        Me._skipPage3 = False

        ' Pages 5 to 10 are always skipped, so Next from the last shown page (3 or 4) cascades
        ' straight to page 11 and starts the migration.
        Me._skipPage5 = True
        Me._skipPage6 = True
        Me._skipPage7 = True
        Me._skipPage8 = True
        Me._skipPage9 = True
        Me._skipPage10 = True

        ' _currentPage is still 1 here, so the welcome page is shown first.
        ActivatePage(_currentPage)

    End Sub

    Private Sub frmWizard_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MyBase.Closing
        ' Closing proceeds with no prompt when the finished flag is set (the form is only hidden)
        ' or when _closeNowFlag is set.
        If Not _closeNowFlag Then
            If FinishedWizard Then
                Me.Hide()
            Else
                ' The default button is Button2, so pressing Enter answers No and keeps the wizard
                ' open; Yes marks the result as Cancel and lets the close go ahead.
                If ThreadSafe.MmcMessageBox("Are you sure want to cancel the Wizard?", MessageBoxIcon.Question, MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button2, ApplicationProductName, Me) = System.Windows.Forms.DialogResult.Yes Then
                    Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
                Else
                    ' Setting e.Cancel stops the close that the Cancel button or the window's
                    ' close box started.
                    e.Cancel = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The Select covers pages 1 to 11 only; for page 12 every panel stays hidden and DoPageWork
    ''' closes the form.
    ''' </summary>
    Private Sub ActivatePage(ByVal intPageNumber As Integer)
        ' This takes which ever page number is passed to it as intPageNumber. Then
        ' turns all the pages to not visible. Using the select case it makes the
        ' page specified into being visible.
        ' it also enables and disables the next and back buttons


        ' turn all pages off
        panPage1.Visible = False
        panPage2.Visible = False
        panPage3.Visible = False
        panPage4.Visible = False
        panPage5.Visible = False
        panPage6.Visible = False
        panPage7.Visible = False
        panPage8.Visible = False
        panPage9.Visible = False
        panPage10.Visible = False
        panPage11.Visible = False

        ' turn on the correct page
        Select Case intPageNumber
            Case 1
                panHeader.Visible = False
                cmdNext.Enabled = True
                cmdBack.Enabled = False
                cmdCancel.Enabled = True
                panPage1.Visible = True
                ' On the welcome page the bottom divider takes the page colour so it blends in;
                ' DoPageWork restores the form colour for every other page.
                gpbLineBottom.BackColor = panPage1.BackColor
            Case 2
                panHeader.Visible = True
                cmdNext.Enabled = True
                cmdBack.Enabled = True
                cmdCancel.Enabled = True
                panPage2.Visible = True
            Case 3
                panHeader.Visible = True
                cmdNext.Enabled = True
                cmdBack.Enabled = True
                cmdCancel.Enabled = True
                panPage3.Visible = True
            Case 4
                panHeader.Visible = True
                cmdNext.Enabled = True
                cmdBack.Enabled = True
                cmdCancel.Enabled = True
                panPage4.Visible = True
            Case 5
                panHeader.Visible = True
                cmdNext.Enabled = True
                cmdBack.Enabled = True
                cmdCancel.Enabled = True
                panPage5.Visible = True
            Case 6
                panHeader.Visible = True
                cmdNext.Enabled = True
                cmdBack.Enabled = True
                cmdCancel.Enabled = True
                panPage6.Visible = True
            Case 7
                panHeader.Visible = True
                cmdNext.Enabled = True
                cmdBack.Enabled = True
                cmdCancel.Enabled = True
                panPage7.Visible = True
            Case 8
                panHeader.Visible = True
                cmdNext.Enabled = True
                cmdBack.Enabled = True
                cmdCancel.Enabled = True
                panPage8.Visible = True
            Case 9
                panHeader.Visible = True
                cmdNext.Enabled = True
                cmdBack.Enabled = True
                cmdCancel.Enabled = True
                panPage9.Visible = True
            Case 10
                panHeader.Visible = True
                cmdNext.Enabled = True
                cmdBack.Enabled = True
                cmdCancel.Enabled = True
                panPage10.Visible = True
            Case 11
                panHeader.Visible = True
                cmdNext.Enabled = True
                ' Back and Cancel are disabled on the progress page so the running migration
                ' cannot be left part-way; DoPageWork also turns Next off until DoWork finishes.
                cmdBack.Enabled = False
                cmdCancel.Enabled = False
                panPage11.Visible = True
        End Select

        ' Page-specific text and enablement run after the buttons are set, so DoPageWork's Next
        ' state overrides the default enabled value set above.
        DoPageWork(intPageNumber)
    End Sub

    Private Sub DoPageWork(ByVal intPageNumber As Integer)
        ' Undoes the page 1 colour change on the bottom divider for every later page.
        If intPageNumber <> 1 Then gpbLineBottom.BackColor = Me.BackColor

        ' This sub has a select case and for every page that ActivatePage handles
        ' there is some code to deal with that page
        Select Case intPageNumber
            Case 1
                ' Page 1 - Welcome screen
                lblWelcome.Text = "Welcome to the " & ApplicationProductName
                lblPage1Text.Text = "This Wizard will allow you to update the existing Fenrirex Server Certificate." & vbCrLf & vbCrLf & _
                  "NB: All encrypted data stored with the existing certificate will be de-crypted and re-encrypted using the new certificate at the end of the wizard."
                lblContinue.Text = "To continue, click Next."

                ' Clears TopMost so the MMC message boxes raised from later pages are not hidden
                ' behind the wizard.
                Me.TopMost = False
            Case 2
                ' Page 2 - Current certificate details
                lblHeaderHeading.Text = "Current Fenrirex Server Certificate"
                lblHeaderText.Text = "The current Certificate used to protect information stored by the Fenrirex Server."
                lblPage2Text.Text = "The Certificate with the Private Key must be installed on all Fenrirex Servers. The Private Key must be kept secure at all times."

                Try
                    ' Next is enabled only when the stored certificate is found with its private
                    ' key, because the old data can only be decrypted with that key; a lookup
                    ' failure shows Not Found and blocks Next.
                    Me._oldCrypto.ReloadCertificateFromStore()
                    Me.txtPrivateKeyOld.Text = Me._oldCrypto.HasPrivateKey.ToString()
                    Me.cmdNext.Enabled = Me._oldCrypto.HasPrivateKey
                Catch ex As Exception
                    Me.txtPrivateKeyOld.Text = "Not Found"
                    Me.cmdNext.Enabled = False
                End Try

                ' Offered only when no private key is available. Answering Yes clears the old
                ' certificate in memory and in the settings copy, so DoWork skips migration and
                ' generates a new global key. Page 4 is still shown.
                If Not _oldCrypto.HasPrivateKey AndAlso ThreadSafe.MmcMessageBox("No Private Key was found for the currently configured Certificate." & vbCrLf & "Would you like to discard the currently configured Certificate?" & vbCrLf & "Warning: If the certificate is discarded any currently encrypted data will be lost!", MessageBoxIcon.Question, MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button2, "Certificate Removal", Me) = Windows.Forms.DialogResult.Yes Then
                    _oldCrypto = New AsymmetricCrypto()
                    _globalSettings.FenrirexServerCertificate = String.Empty
                    txtFriendlyNameOld.Text = String.Empty
                    txtSubjectNameOld.Text = String.Empty
                    txtThumbprintOld.Text = String.Empty
                    txtPrivateKeyOld.Text = String.Empty
                    cmdNext.Enabled = True
                End If

            Case 3
                ' Page 3 - New certificate details
                lblHeaderHeading.Text = "New Fenrirex Server Certificate"
                lblHeaderText.Text = "The new Certificate used to protect information stored by the Fenrirex Server."
                lblPage3Text.Text = "Click select and choose a certificate from the Windows Computer Certificate store. If you do not want to choose a new certificate click Cancel."

                'Show the selected certificate, if any...
                If _newCrypto.Certificate Is Nothing Then
                    ' Until a certificate has been chosen with Select, Next stays disabled; when
                    ' the user comes back to this page, the earlier choice is shown again.
                    cmdNext.Enabled = False
                Else
                    Try
                        Me.txtFriendlyName.Text = Me._newCrypto.Certificate.FriendlyName
                        Me.txtSubjectName.Text = Me._newCrypto.Certificate.Subject
                        Me.txtThumbprint.Text = Me._newCrypto.Certificate.Thumbprint
                        Me.txtPrivateKey.Text = Me._newCrypto.HasPrivateKey.ToString()
                        ' A certificate without its private key is refused, since the servers
                        ' would not be able to decrypt data encrypted with it.
                        Me.cmdNext.Enabled = Me._newCrypto.HasPrivateKey
                    Catch ex As Exception
                        ThreadSafe.MmcMessageBox("An error occured loading the selected certificate, please select an alternative." & vbCrLf & ex.Message, MessageBoxIcon.Error, "Certificate Error", Me)
                        Me.txtFriendlyName.Text = String.Empty
                        Me.txtSubjectName.Text = String.Empty
                        Me.txtThumbprint.Text = String.Empty
                        Me.txtPrivateKey.Text = String.Empty
                    End Try
                End If

            Case 4
                ' Page 4 - Confirm certificate change
                lblHeaderHeading.Text = "Certificate change confirmation"
                lblHeaderText.Text = "Proceed with the change to the new certificate."
                lblPage4Text.Text = "The new certificate is about to be installed. This process may take some time while Password Vault data for all user accounts is decrypted and re-encrypted with the new certificate." & vbCrLf & vbCrLf & _
                "NOTES:" & vbCrLf & _
                "• This process cannot be cancelled or rolled back." & vbCrLf & _
                "• The new certificate (with private key) must be installed on ALL Fenrirex Servers" & vbCrLf & _
                "   prior to running this wizard." & vbCrLf & _
                "• Do not remove the old certificate from any Fenrirex Server (with private key) until" & vbCrLf & _
                "   all data has been migrated." & vbCrLf & _
                "• Data may be lost if a failure occurs during the certificate change process." & vbCrLf & vbCrLf & _
                "If you do not wish to proceed with the certificate change click Cancel now, otherwise check the 'I Acknowledge' box and click Next to begin."
                ' Next follows the acknowledgement box on entry, and
                ' chkIAcknowledge_CheckedChanged keeps it in step after that, so the migration
                ' cannot start unchecked.
                Me.cmdNext.Enabled = chkIAcknowledge.Checked

            ' Reached only when _skipPage10 is False; it also restores the Next caption in case it
            ' was changed earlier.
            Case 10
                ' Page 10 - Information has been collected are we read to apply it?
                lblHeaderHeading.Text = "Apply the configuration?"
                lblHeaderText.Text = "Are you ready to apply the directory settings?"
                lblPage10Text.Text = "The " & ApplicationProductName & " has gathered all the information required to configure the Fenrirex Server Certificate." & vbCrLf & vbCrLf & "Click Next to apply the configuration changes."
                cmdNext.Text = "&Next >"

            Case 11
                ' Page 11 - Progress
                lblHeaderHeading.Text = "Certificate configuration"
                lblHeaderText.Text = "Fenrirex Server is replacing the certificate."
                lblPage11Text.Text = "Update Progress..."
                ' Next is disabled and relabelled Finish until DoWork re-enables it; clicking it
                ' then moves to page 12, which closes the wizard.
                ThreadSafe.SetControlEnabled(cmdNext, False)
                ThreadSafe.SetControlText(cmdNext, "&Finish")

                ' One immediate step shows that work has started before DoWork resets the bar's
                ' maximum.
                ThreadSafe.DoProgressBarPerformStep(prbProgress)

                ' The migration runs on a background thread so the form keeps repainting;
                ' IsBackground means it will not keep the process alive if the application exits.
                Dim CalculateThread As New Thread(AddressOf DoWork)
                CalculateThread.Name = "DoWork"
                CalculateThread.IsBackground = True
                CalculateThread.Priority = ThreadPriority.BelowNormal
                CalculateThread.Start()

            Case 12
                ' Page 12 - Confirmation
                _FinishedWizard = True
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
        End Select

    End Sub


    ''' <summary>
    ''' Runs on the worker thread started by page 11. It takes one of three paths: no old
    ''' certificate, the same certificate, or a full migration. Each path then stores the new
    ''' certificate, re-secures the global key, saves the settings and re-enables Next.
    ''' </summary>
    Private Sub DoWork()
        _log.AddHeader2("DoWork")

        Dim errorsFound As Boolean
        Dim symmetricKey As String
        ' Without an old certificate nothing can be decrypted, so user, hash and key database
        ' migration are all skipped.
        If _oldCrypto.Certificate Is Nothing Then
            _log.AddText("No existing certificate was found thus no data can be migrated.")
            AddToProgress("- Note: No existing certificate was found thus no data can be migrated.")
        Else
            ' A matching thumbprint means the data is already protected by this certificate, so
            ' only the global key and the settings steps below run.
            If _oldCrypto.Certificate.Thumbprint = _newCrypto.Certificate.Thumbprint Then
                _log.AddText("The newly selected certificate is the same as the existing certificate. No data will be migraded.")
                AddToProgress("- Note: The newly selected certificate is the same as the existing certificate.")
                AddToProgress("        No data will be migraded.")
            Else
                Dim dc As AbstractConnection = Singleton.Instance().Connection

                _log.AddText("Looking for domains.")
                AddToProgress("- Looking for domains...", False)
                Dim domains = Core.Singleton.Instance().GetDomainControllerManager().DomainDnsNames

                _log.AddText(String.Format("domains.Count: {0}", domains.Count))
                AddToProgress(String.Format("  {0} found.", domains.Count))

                ' With zero domains, no user or database migration happens and errorsFound stays
                ' False, but the new certificate is still stored below.
                If domains.Count > 0 Then
                    For Each domainDnsName As String In domains
                        ' Each domain has its own Try, so a failure is logged, sets errorsFound
                        ' and moves on to the next domain instead of ending the run.
                        Try
                            _log.AddText(String.Format("Migrating Password Vault data data for users in domains {0}...", domainDnsName), False)
                            AddToProgress("")
                            AddToProgress(String.Format("- Migrating Password Vault data for users in domains {0}...", domainDnsName), False)

                            'lets do Online Vault users 
                            If _globalSettings.PasswordVaultEnabled Then
                                _log.AddText("")
                                AddToProgress("")

                                ' Each row is one account; column 0 is the name shown in progress
                                ' and column 5 is what User is built from.
                                Dim users As String(,) = dc.GetUsersTable(domainDnsName, AbstractConnection.Products.Both)

                                Dim userCount As Integer = users.GetLength(0)
                                _log.AddText(String.Format("userCount: {0}", userCount))
                                ' The maximum is one above the user count. With 3 users it is 4,
                                ' and the bar stops at 3 after the loop until DoWork sets Value to
                                ' Maximum at the very end.
                                ThreadSafe.MaximumAsync(prbProgress, userCount + 1)
                                ThreadSafe.ValueAsync(prbProgress, 0)

                                ' Filled on the first decryption failure and then reused for the
                                ' rest of this domain's users, so the machine store is read at
                                ' most once per domain.
                                Dim certificateThumbprints As String() = Nothing
                                For i As Integer = 0 To userCount - 1
                                    ' Cleared for each user so a key left over from the previous
                                    ' account cannot make the recovery check below pass wrongly.
                                    symmetricKey = String.Empty

                                    Try
                                        _log.AddText(String.Format("Processing account {0}...", users(i, 0)), False)
                                        AddToProgress(String.Format("- Processing account {0}...", users(i, 0)), False)
                                        ' Using disposes the user object even when migrating it
                                        ' throws.
                                        Using user As New User(users(i, 5))
                                            user.LoadProtected()

                                            ' Accounts with no stored vault value are skipped and
                                            ' still count as one progress step.
                                            If String.IsNullOrEmpty(user.OnlineVaultAdPassword) Then
                                                _log.AddText("  Password does not exist.")
                                                AddToProgress("  Skipped.")
                                            Else
                                                Try
                                                    ' The stored value is the user's symmetric key
                                                    ' encrypted with the old certificate; only that
                                                    ' wrapper is re-encrypted, not the vault data
                                                    ' itself.
                                                    symmetricKey = _oldCrypto.DecryptString(user.OnlineVaultAdPassword)
                                                Catch ex As Exception
                                                    _log.AddText(String.Format("Unable to decrypt Password Vault data using previous certificate: {0}", ex))
                                                    AddToProgress("  Unable to decrypt Password Vault data.")
                                                    If certificateThumbprints Is Nothing Then
                                                        certificateThumbprints = AsymmetricCrypto.GetLocalMachineCertificateThumbprints()
                                                    End If
                                                    AddToProgress("  Attempting recovery...", False)
                                                    ' Tries every local machine certificate that has a
                                                    ' private key. A failing certificate is swallowed by
                                                    ' the empty Catch, and the first one that yields a
                                                    ' non-empty key ends the loop.
                                                    For Each thumbprint In certificateThumbprints
                                                        Try
                                                            Using crpyto As New AsymmetricCrypto()
                                                                crpyto.FromThumbprint(thumbprint)
                                                                If crpyto.HasPrivateKey Then
                                                                    'looks like we have a key.
                                                                    symmetricKey = crpyto.DecryptString(user.OnlineVaultAdPassword)
                                                                    AddToProgress(String.Format("  Succeeded using certificate with thumbprint {0}.", thumbprint))

                                                                End If
                                                            End Using
                                                        Catch

                                                        End Try
                                                        If Not String.IsNullOrEmpty(symmetricKey) Then
                                                            'We succeded... Break out.
                                                            Exit For
                                                        End If
                                                    Next
                                                    ' Thrown to the per-user Catch, which logs the
                                                    ' error, sets errorsFound and carries on with the
                                                    ' next account.
                                                    If String.IsNullOrEmpty(symmetricKey) Then
                                                        'We tried everything...
                                                        Throw New ApplicationException("Failed to decrypt Password Vault data.")
                                                    End If
                                                End Try

                                                ' The recovered key is wrapped with the new
                                                ' certificate and saved right away, so each account
                                                ' is migrated independently of the others.
                                                user.OnlineVaultAdPassword = _newCrypto.EncryptString(symmetricKey)

                                                user.Save(False)

                                                _log.AddText("  Migration Done.")
                                                AddToProgress("  Migration Done.")
                                            End If
                                        End Using
                                    Catch ex As Exception
                                        _log.AddText(String.Format("Error: {0}", ex))
                                        AddToProgress(String.Format("  Error: {0}", ex.Message))
                                        errorsFound = True
                                    End Try
                                    ' Steps once per account whatever the outcome, so the bar
                                    ' tracks accounts processed.
                                    ThreadSafe.PerformStepAsync(prbProgress)
                                Next
                            Else
                                ' With the vault disabled the user pass is skipped, but this
                                ' domain's hash database is still migrated below.
                                _log.AddText("  Skipped.")
                                AddToProgress("  Skipped.")
                            End If

                            _log.AddLineBlank()

                            _log.AddText(String.Format("Migrating hash database key for domain {0}...", domainDnsName), False)
                            AddToProgress("")
                            AddToProgress(String.Format("- Migrating hash database key for domain {0}...", domainDnsName), False)

                            ' If the database exists and loads, its certificate is replaced. If it
                            ' exists but fails to load, it is deleted and errorsFound is left
                            ' unchanged. A missing database is skipped.
                            Using passwordDB As New Core.HashDatabase(domainDnsName, _log)
                                If passwordDB.DatabaseExists() Then
                                    _log.AddText("")
                                    _log.AddText("Calling Load()")
                                    passwordDB.Load()
                                    _log.AddText(String.Format("hashDB.Loaded: {0}", passwordDB.Loaded))
                                    If passwordDB.Loaded Then
                                        _log.AddText("Calling ReplaceCertificate()")
                                        ' X509ContentType.Cert exports only the public
                                        ' certificate, so the databases receive no private key
                                        ' material.
                                        passwordDB.ReplaceCertificate(_newCrypto.GetBase64Cert(X509ContentType.Cert))
                                        _log.AddText("  Done.")
                                        AddToProgress("  Done.")
                                    Else
                                        _log.AddText("Calling DeleteDatabase()")
                                        passwordDB.DeleteDatabase()
                                        _log.AddText("  Unable to migrate, database deleted.")
                                        AddToProgress("  Unable to migrate, database deleted.")
                                    End If
                                Else
                                    _log.AddText("  Skipped.")
                                    AddToProgress("  Skipped.")
                                End If
                            End Using
                            _log.AddLineBlank()
                        Catch ex As Exception
                            _log.AddText(String.Format("Error migrating domain {0}: {1}", domainDnsName, ex))
                            AddToProgress(String.Format("- Error migrating domain {0}: {1}", domainDnsName, ex.Message))
                            errorsFound = True
                            _log.AddText("errorsFound = True")
                        End Try
                    Next

                    _log.AddLineBlank()

                    'Migrate this key
                    _log.AddText("Migrating YubiKey database key...", False)
                    AddToProgress("")
                    AddToProgress("- Migrating YubiKey database key...", False)
                    ' A single key database, shared across domains, is migrated once after the
                    ' domain loop. Unlike the hash databases, a load failure here is kept and sets
                    ' errorsFound.
                    Using passwordDB As New Core.YubiKeyDatabase("Yubikeys", _log)
                        If passwordDB.DatabaseExists() Then
                            _log.AddText("Calling Load()")
                            passwordDB.Load()
                            _log.AddText(String.Format("hashDB.Loaded: {0}", passwordDB.Loaded))
                            If passwordDB.Loaded Then
                                _log.AddText("Calling ReplaceCertificate()")
                                passwordDB.ReplaceCertificate(_newCrypto.GetBase64Cert(X509ContentType.Cert))
                                _log.AddText("  Done.")
                                AddToProgress("  Done.")
                            Else
                                _log.AddText("  Unable to migrate.")
                                AddToProgress("  Unable to migrate.")
                                errorsFound = True
                            End If
                        Else
                            _log.AddText("  Skipped.")
                            AddToProgress("  Skipped.")

                        End If
                    End Using

                    _log.AddLineBlank()
                    _log.AddText(String.Format("errorsFound: {0}", errorsFound))
                    ' The summary line only reports errors; the certificate and global key are
                    ' stored below in either case.
                    If errorsFound Then
                        AddToProgress("- Data migration completed with errors. Please see the Application Event Log for further information.")
                    Else
                        AddToProgress("- Data migration complete.")
                    End If
                Else
                    _log.AddText("Error: No domains were found to migrate.")
                    AddToProgress("- Error: No domains were found to migrate.")
                End If

            End If

            AddToProgress("")
        End If

        _log.AddText("Storing new certificate information.")
        AddToProgress("- Storing new certificate information... ", False)

        ' Stored even after migration errors, so the servers switch to the new certificate
        ' regardless of how many accounts were moved.
        _globalSettings.FenrirexServerCertificate = _newCrypto.GetBase64Cert(X509ContentType.Cert)

        AddToProgress("  Done.")

        AddToProgress("- Migrating global key...", False)
        _log.AddText(String.Format("Old SecuredSymmetricKey: {0}", _globalSettings.SecuredSymmetricKey))
        ' When page 2 discarded the old certificate, _oldCrypto has no Certificate, so a new key
        ' is generated even if a secured key is still stored.
        If String.IsNullOrEmpty(_globalSettings.SecuredSymmetricKey) OrElse _oldCrypto.Certificate Is Nothing Then
            'There is no secured symmetricKey that can be decrypted, Create a new one
            symmetricKey = SymmetricCrypto.CreateEncryptionKeyString()
            _log.AddText(String.Format("New symmetricKey length: {0}", symmetricKey.Length))
        Else
            ' The existing global key is decrypted with the old certificate so the same key
            ' survives the change. A new key is only generated when none is stored or no old
            ' certificate remains to decrypt it.
            symmetricKey = _oldCrypto.DecryptString(_globalSettings.SecuredSymmetricKey)
            _log.AddText(String.Format("Existing symmetricKey length: {0}", symmetricKey.Length))
        End If

        ' The key is encrypted with a certificate rebuilt from the base64 text just saved, so it
        ' matches exactly what the settings now hold.
        Using Crypto As New AsymmetricCrypto()
            _log.AddText("Loading base64cert")
            Crypto.FromBase64Cert(_globalSettings.FenrirexServerCertificate)
            _globalSettings.SecuredSymmetricKey = Crypto.EncryptString(symmetricKey)
            _log.AddText(String.Format("SecuredSymmetricKey: {0}", _globalSettings.SecuredSymmetricKey))
        End Using

        _log.AddText("Backing up key data...")
        ' The backup is taken after the new SecuredSymmetricKey is set and before the settings are
        ' saved.
        Common.BackupSecuredSymmetricKey(_globalSettings, _log)
        AddToProgress("  Done.")

        _log.AddText("Saving global settings...")
        ' This is the only place the settings are persisted, including the certificate removal
        ' chosen on page 2.
        _globalSettings.Save()

        _log.AddText(String.Format("The {0} is complete.", ApplicationProductName))
        _log.AddLineBlank()

        AddToProgress("")
        AddToProgress(String.Format("The {0} is complete.", ApplicationProductName))

        ' The whole progress box text goes into a single Information entry, which is what the
        ' with-errors message tells the user to check.
        EventLog.WriteEntry(EventLogs.FenrirexMMC, String.Format("{0} log: {1}{2}{3}", ApplicationProductName, vbCrLf, vbCrLf, ThreadSafe.TextAsync(rtbProgress)), EventLogEntryType.Information, 1730)
        _log.AddLineBlank()

        ' Fills the bar completely (for example Value 4 of 4) and enables Finish, which is the
        ' only way forward from page 11.
        ThreadSafe.ValueAsync(prbProgress, ThreadSafe.MaximumAsync(prbProgress))
        ThreadSafe.EnabledAsync(cmdNext, True)

        _log.AddText("DoWork Complete.")
        _log.AddLineBlank()
    End Sub


    ''' <summary>
    ''' Appends through ThreadSafe so DoWork can call it off the UI thread. Passing False lets the
    ''' next call finish the same line, giving for example "- Looking for domains...  3 found.".
    ''' </summary>
    Friend Sub AddToProgress(ByVal UpdateText As String, Optional ByVal NewLine As Boolean = True)
        If NewLine Then
            UpdateText += vbNewLine
        End If
        ThreadSafe.SetAppendText(rtbProgress, UpdateText)
    End Sub

    ''' <summary>
    ''' The skip checks run in ascending order, so several skipped pages cascade in one click. From
    ''' 4 the page moves through 5 to 10, all skipped, to 11; from 11 it goes to 12, which closes
    ''' the form.
    ''' </summary>
    Private Sub cmdNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNext.Click
        ' If they click next, go to the next page. Then makes sure that page is
        ' activated.
        _currentPage += 1

        If _currentPage = 2 And _skipPage2 Then _currentPage += 1
        If _currentPage = 3 And _skipPage3 Then _currentPage += 1
        If _currentPage = 4 And _skipPage4 Then _currentPage += 1
        If _currentPage = 5 And _skipPage5 Then _currentPage += 1
        If _currentPage = 6 And _skipPage6 Then _currentPage += 1
        If _currentPage = 7 And _skipPage7 Then _currentPage += 1
        If _currentPage = 8 And _skipPage8 Then _currentPage += 1
        If _currentPage = 9 And _skipPage9 Then _currentPage += 1
        If _currentPage = 10 And _skipPage10 Then _currentPage += 1

        ActivatePage(_currentPage)
    End Sub

    ''' <summary>
    ''' The checks run in descending order so skipped pages cascade backwards. From 3 with no stored
    ''' certificate the page moves to 2, which is skipped, and lands on 1.
    ''' </summary>
    Private Sub cmbBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBack.Click
        ' If they click back go to the previous page, then makes sure that page is
        ' activated.
        _currentPage -= 1

        If _currentPage = 10 And _skipPage10 Then _currentPage -= 1
        If _currentPage = 9 And _skipPage9 Then _currentPage -= 1
        If _currentPage = 8 And _skipPage8 Then _currentPage -= 1
        If _currentPage = 7 And _skipPage7 Then _currentPage -= 1
        If _currentPage = 6 And _skipPage6 Then _currentPage -= 1
        If _currentPage = 5 And _skipPage5 Then _currentPage -= 1
        If _currentPage = 4 And _skipPage4 Then _currentPage -= 1
        If _currentPage = 3 And _skipPage3 Then _currentPage -= 1
        If _currentPage = 2 And _skipPage2 Then _currentPage -= 1

        ActivatePage(_currentPage)
    End Sub

    ''' <summary>
    ''' Fixed layout on a 500 by 360 client area. The header is 61 high. Page 1 fills the top 313
    ''' pixels beside its 164-wide picture. Pages 2 to 11 share one slot at Y 60, 253 high, below
    ''' the header.
    ''' </summary>
    Private Sub InitSizes()
        ' This sub makes sure everything on the form is sized correctly.

        ' variable to store the point
        Dim thispoint As Point

        ' variable to store the size
        Dim thissize As Size

        ' set the form size
        thissize.Width = 500
        thissize.Height = 360
        Me.ClientSize = thissize

        ' set the header size and location
        thispoint.X = 0
        thispoint.Y = 0
        thissize.Width = 500
        thissize.Height = 61
        panHeader.Size = thissize
        panHeader.Location = thispoint

        ' set the location and size for all pages
        thispoint.X = 0
        thispoint.Y = 0
        thissize.Width = 500
        thissize.Height = 313
        panPage1.Size = thissize
        panPage1.Location = thispoint

        thispoint.X = 0
        thispoint.Y = 60
        thissize.Width = 500
        thissize.Height = 253
        panPage2.Size = thissize
        panPage2.Location = thispoint

        panPage3.Size = thissize
        panPage3.Location = thispoint

        panPage4.Size = thissize
        panPage4.Location = thispoint

        panPage5.Size = thissize
        panPage5.Location = thispoint

        panPage6.Size = thissize
        panPage6.Location = thispoint

        panPage7.Size = thissize
        panPage7.Location = thispoint

        panPage8.Size = thissize
        panPage8.Location = thispoint

        panPage9.Size = thissize
        panPage9.Location = thispoint

        panPage10.Size = thissize
        panPage10.Location = thispoint

        panPage11.Size = thissize
        panPage11.Location = thispoint

        ' where the icon for the first page is located and its size
        thispoint.X = 0
        thispoint.Y = 0
        thissize.Width = 164
        thissize.Height = 313
        picPage1.Size = thissize
        picPage1.Location = thispoint

        ' sets the location and size for the top and bottom line
        thissize.Width = Me.Width
        thissize.Height = 4
        thispoint.X = 0
        thispoint.Y = 56
        gpbLineTop.Size = thissize
        gpbLineTop.Location = thispoint
        thispoint.X = 0
        thispoint.Y = 311
        gpbLineBottom.Size = thissize
        gpbLineBottom.Location = thispoint

        ' sets the size for the navigation buttons
        thissize.Width = 75
        thissize.Height = 23
        cmdBack.Size = thissize
        cmdNext.Size = thissize
        cmdCancel.Size = thissize

        ' sets the location for the navigation buttons
        thispoint.X = 255
        thispoint.Y = 328
        cmdBack.Location = thispoint
        thispoint.X = 330
        cmdNext.Location = thispoint
        thispoint.X = 415
        cmdCancel.Location = thispoint
        ' Centred only after the final size is set, so the position reflects the real window size.
        CenterToScreen()

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' When cancel button is clicked, close the form
        Me.Close()
    End Sub

    Private Sub rtbProgress_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rtbProgress.TextChanged
        ' this sub sends the rich text box control to the last line added
        rtbProgress.SelectionStart = rtbProgress.TextLength
        rtbProgress.ScrollToCaret()
    End Sub


#Region "ImportOfflineLicence"

    Private Sub cmdImportOfflineLicenceBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ofdImportLicenceFile.ShowDialog()
        ' Next depends on the dialog's FileName after it closes, so cancelling with no earlier
        ' choice leaves Next disabled.
        cmdNext.Enabled = Not String.IsNullOrEmpty(ofdImportLicenceFile.FileName)
    End Sub

    Private Sub llbCertInfoOld_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llbCertInfoOld.LinkClicked
        ' The viewer is opened only when settings still hold a certificate; after a discard on
        ' page 2 the link does nothing.
        If Not String.IsNullOrEmpty(Me._globalSettings.FenrirexServerCertificate) Then
            Try
                Me._oldCrypto.ShowCertificateUI()
            Catch ex As Exception
                ThreadSafe.MmcMessageBox("An error occured loading the stored certificate, please install a new certificate." & vbCrLf & ex.Message, MessageBoxIcon.Exclamation, "Certificate Error", Me)
            End Try
        End If
    End Sub

    Private Sub cmdSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSelect.Click
        Try
            Dim selectedCrypto As New AsymmetricCrypto()
            ' The choice comes from the personal (My) store. It is held in a local variable so
            ' that a rejected or failed pick leaves the previous _newCrypto untouched.
            selectedCrypto.FromUI(StoreName.My, "Certificate Selection", "Select a Certificate to use for the Fenrirex Server.")
            ' Choosing the certificate already in use is refused, since migrating onto itself
            ' would change nothing.
            If Me._oldCrypto.Certificate IsNot Nothing AndAlso selectedCrypto.Certificate.Thumbprint = Me._oldCrypto.Certificate.Thumbprint Then
                ThreadSafe.MmcMessageBox("The selected certificate is already in use.", MessageBoxIcon.Error, "Duplicate Certificate", Me)
                Return
            End If
            Me._newCrypto = selectedCrypto
            Me.txtFriendlyName.Text = Me._newCrypto.Certificate.FriendlyName
            Me.txtSubjectName.Text = Me._newCrypto.Certificate.Subject
            Me.txtThumbprint.Text = Me._newCrypto.Certificate.Thumbprint
            Me.txtPrivateKey.Text = Me._newCrypto.HasPrivateKey.ToString()
            ' As on page 3, Next is enabled only when the chosen certificate has its private key.
            Me.cmdNext.Enabled = Me._newCrypto.HasPrivateKey
        Catch ex As Exception
            ThreadSafe.MmcMessageBox("An error occured loading the selected certificate, please select an alternative." & vbCrLf & ex.Message, MessageBoxIcon.Exclamation, "Certificate Error", Me)
            Me.txtFriendlyName.Text = String.Empty
            Me.txtSubjectName.Text = String.Empty
            Me.txtThumbprint.Text = String.Empty
            Me.txtPrivateKey.Text = String.Empty
        End Try
    End Sub

    Private Sub chkIAcknowledge_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkIAcknowledge.CheckedChanged
        ' Keeps page 4's Next button tied to the acknowledgement box while the user toggles it.
        cmdNext.Enabled = chkIAcknowledge.Checked
    End Sub

#End Region

End Class
