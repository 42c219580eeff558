Imports Fenrirex.Core
Imports Fenrirex.Core.Common
Imports Fenrirex.Core.Messages
Imports System.DirectoryServices
Imports System.ComponentModel
Imports Microsoft.ManagementConsole
Imports System.IO
Imports System.ServiceProcess

''' <summary>
''' Eleven-page wizard for one or more directory accounts. Pages 2 to 11 share one location and are
''' switched by visibility. Page 11 applies the settings and page 12 closes the form.
''' </summary>
Public Class ManagePinPassWizard

    ' Flags to indicate whether the corresponding page is to be shown or hidden.
    Dim _skipPage2 As Boolean
    Dim _skipPage3 As Boolean
    Dim _skipPage4 As Boolean
    Dim _skipPage5 As Boolean
    Dim _skipPage6 As Boolean
    Dim _skipPage7 As Boolean
    Dim _skipPage8 As Boolean
    Dim _skipPage9 As Boolean
    Dim _skipPage10 As Boolean

    ''' <summary>
    ''' For a single account this holds the object loaded in Load. DoWork replaces it for each
    ''' account when several are selected.
    ''' </summary>
    Dim _user As User
    Dim _globalSettings As GlobalSettings
    ''' <summary>
    ''' Set from valid PIN entry on page 5. DoWork replaces it for generated, AD-password and no-PIN
    ''' methods.
    ''' </summary>
    Dim _newPIN As String = String.Empty
    Dim _message As Message

    ''' <summary>
    ''' The designer spreads the pages over a 1051 x 1008 area. This shrinks the client area to 500
    ''' x 360 and stacks pages 2 to 11 at (0, 60), so visibility alone decides which page shows.
    ''' </summary>
    Private Sub InitSizes()
        Dim loc As New Point
        Dim size As New Size
        ' General Size and Position information
        size.Width = 500
        size.Height = 360
        Me.ClientSize = size
        '
        loc.X = 0
        loc.Y = 0
        size.Width = 500
        size.Height = 61
        panHeader.Size = size
        panHeader.Location = loc
        '
        loc.X = 0
        loc.Y = 0
        size.Width = 500
        size.Height = 313
        panPage1.Size = size
        panPage1.Location = loc
        '
        loc.X = 0
        loc.Y = 60
        size.Width = 500
        size.Height = 253
        panPage2.Size = size
        panPage2.Location = loc
        panPage3.Size = size
        panPage3.Location = loc
        panPage4.Size = size
        panPage4.Location = loc
        panPage5.Size = size
        panPage5.Location = loc
        panPage6.Size = size
        panPage6.Location = loc
        panPage8.Size = size
        panPage8.Location = loc
        panPage7.Size = size
        panPage7.Location = loc
        panPage9.Size = size
        panPage9.Location = loc
        panPage10.Size = size
        panPage10.Location = loc
        panPage11.Size = size
        panPage11.Location = loc
        '
        loc.X = 0
        loc.Y = 0
        size.Width = 164
        size.Height = 313
        picPage1.Size = size
        picPage1.Location = loc
        '
        size.Width = Me.Width
        size.Height = 4
        loc.X = 0
        loc.Y = 56
        gpbLineTop.Size = size
        gpbLineTop.Location = loc
        loc.X = 0
        loc.Y = 311
        gpbLineBottom.Size = size
        gpbLineBottom.Location = loc
        ' Size and location of all  buttons
        size.Width = 75
        size.Height = 23
        cmdBack.Size = size
        cmdNext.Size = size
        cmdCancel.Size = size
        loc.X = 255
        loc.Y = 328
        cmdBack.Location = loc
        loc.X = 330
        cmdNext.Location = loc
        loc.X = 415
        cmdCancel.Location = loc
        ' Center doesn't work before setting the size and the locations of the form and its controls
        Me.CenterToScreen()
    End Sub

#Region " Wizard variable declarations and properties "

    ' Holds the current page number.
    Dim _currentPage As Integer = 1

    ' Flag to indicate if wizard has completed succesfully.
    Private _flgFinishedWizard As Boolean
    Private _flgCloseNow As Boolean

    Public Property ApplicationProductName As String
    ''' <summary>
    ''' One or more directory paths, which must be set before the form loads.
    ''' </summary>
    Public Property AccountDirectPaths As String()

#End Region 'Wizard variable declarations and properties

#Region " Wizard Form + Navigation"

    ' Do the form initializiation.
    Private Sub frmWizard_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        If String.IsNullOrEmpty(Me.ApplicationProductName) Then
            Me.ApplicationProductName = "Fenrirex Wizard"
        End If
        Me.Text = Me.ApplicationProductName

        ' We need the account name to start the dialog.
        If Me.AccountDirectPaths.Length = 0 Then
            Throw New ApplicationException( _
                "The AccountName property must be set before the form can be loaded.")
        End If

        Me.InitSizes()
        ' Skipping and Re-Executing of pages is disabled.
        Me._skipPage4 = True
        Me._skipPage9 = True

        'Pre-Populate values from AD
        _globalSettings = Singleton.Instance.GetGlobalSettings()

        If Me.AccountDirectPaths.Length = 1 Then
            _user = New User(Me.AccountDirectPaths(0))
            Try
                _user.LoadProtected()
            Catch ex As Exception
                MmcMessageBox("An error occurred while loading user account information from the directory. Run the User Account Management Wizard to repair the account." & vbNewLine & vbNewLine & ex.Message, MessageBoxIcon.Exclamation, Me.ApplicationProductName, Me)
                ' _flgCloseNow makes the Closing handler close without asking for confirmation.
                _flgCloseNow = True
                Close()
            End Try

            'populate data
            chkUseSecondaryEmailAddress.Enabled = Not String.IsNullOrEmpty(_user.MailAddress2)

            chkUseSecondaryEmailAddress.Text = "Use Secondary Email Address"

            If _user.ExternalUser Then
                rbtPINisADpassword.Enabled = False
                rbtPINisADpassword.Visible = False
            Else
                rbtPINisADpassword.Enabled = True
                rbtPINisADpassword.Visible = True
                If _user.PinPassPINisADpassword Then
                    rbtPINisADpassword.Checked = True
                Else
                    rbtManualSpecified.Checked = True
                End If
            End If

            ' An OTP length equal to its type's default value is taken as an account that was
            ' never configured. Defaults are applied: enabled, no remote seed, 6 digits and 3
            ' codes per message.
            If _user.PinPassOTPLength = Nothing Then
                chkPinPassEnabled.Checked = True
                chkEnableRemoteSeed.Checked = False

                nudCodeLength.Value = 6
                nudTokensPerMessage.Value = 3
            Else
                chkPinPassEnabled.Checked = _user.PinPassEnabled()
                chkEnableRemoteSeed.Checked = _user.EnableRemoteSeed
                ' NumericUpDown.Value throws outside Minimum to Maximum. A stored length outside 6
                ' to 8, or a count outside 1 to 10, falls back to the minimum.
                Try
                    nudCodeLength.Value = _user.PinPassOTPLength
                Catch
                    nudCodeLength.Value = nudCodeLength.Minimum
                End Try
                Try
                    nudTokensPerMessage.Value = _user.PinPassTokensPerMessage
                Catch
                    nudTokensPerMessage.Value = nudTokensPerMessage.Minimum
                End Try

                txtPIN1.Text = _user.PinPassPIN
                txtPIN2.Text = _user.PinPassPIN
            End If

            ' The stored delivery value is used directly as the list index, so the item order must
            ' stay "No delivery / Soft Token" = 0, "SMS / Text" = 1, "Email" = 2. DoWork writes
            ' the index back the same way.
            cmbDelivery.SelectedIndex = _user.PinPassDelivery

            ' The queue type is stored 1-based and the list is 0-based. Stored 1 (Real-Time) maps
            ' to index 0 and stored 2 (Pre-Send) to index 1. DoWork adds the 1 back when it saves.
            cmbQueueType.SelectedIndex = _user.PinPassQueueType - 1

            ' The lifespan must be assigned after the queue type above. Selecting the queue type
            ' fires cmbQueueType_SelectedIndexChanged, which resets the lifespan to 1 or to the
            ' global real-time value.
            Try
                nudTokenLifespan.Value = _user.PinPassTokenLifespan
            Catch
                nudTokenLifespan.Value = 1
            End Try
        Else
            ' With several accounts one typed PIN would apply to every account, so a generated PIN
            ' is selected and manual entry is disabled.
            rbtAutoGenerate.Checked = True

            rbtManualSpecified.Enabled = False
            ' With several accounts, only the first path is tested for the Realms container. If it
            ' lies there, the AD-password option is hidden for the whole run.
            rbtPINisADpassword.Enabled = Not Me.AccountDirectPaths(0).Contains(String.Format("CN={0},CN=Fenrirex,CN=System", "Realms"))
            rbtPINisADpassword.Visible = rbtPINisADpassword.Enabled
        End If

        ' When the policy enforces a PIN, OTP-only sign-in cannot be chosen.
        rbtNoPIN.Enabled = Not _globalSettings.PinPassPINEnforced

        ' There's always a selected delivery type and Queue type
        nudTokensPerMessage.Enabled = chkPinPassEnabled.Checked And cmbQueueType.SelectedIndex = 1 And cmbDelivery.SelectedIndex > 0
        If String.IsNullOrEmpty(cmbDelivery.Text) Then cmbDelivery.Text = CType(cmbDelivery.Items(0), String)
        If String.IsNullOrEmpty(cmbQueueType.Text) Then cmbQueueType.Text = CType(cmbQueueType.Items(0), String)

        'LOAD PRIMARY / SINGLE ATTRIBUTE DETAILS
        If String.IsNullOrEmpty(_globalSettings.ADEmailAddressCustomAttribute) Then
            Me.chkUseSecondaryEmailAddress.Visible = False
            Me.grbEmail.Height = 81
        Else
            Me.chkUseSecondaryEmailAddress.Visible = True
            Me.grbEmail.Height = 100
        End If

        ' One Message object serves every account and address. It is cleared after each email
        ' sent.
        _message = New Message
        ' Activate the first page of the wizard.
        ActivatePage(_currentPage)
    End Sub

    ''' <summary>
    ''' There are three exits. A load failure closes silently. A finished run disposes the account
    ''' and hides the form. Anything else asks for confirmation first, and answering No cancels the
    ''' close.
    ''' </summary>
    Private Sub frmWizard_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MyBase.Closing
        If _flgCloseNow Then
        ElseIf _flgFinishedWizard Then
            If Not _user Is Nothing Then
                _user.Dispose()
            End If
            Me.Hide()
        Else
            ' Button2 makes No the default answer.
            If MmcMessageBox("Are you sure want to cancel the Wizard?", MessageBoxIcon.Question, MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button2, Me.ApplicationProductName, Me) = DialogResult.Yes Then
                If Not _user Is Nothing Then
                    _user.Dispose()
                End If

                Me.DialogResult = DialogResult.Cancel
            Else
                e.Cancel = True
            End If
        End If
    End Sub
    ' Activates the selected page of the wizard
    Private Sub ActivatePage(ByVal intPageNumber As Integer)
        ' First hide all the panels. We make the required panel visible later.
        panPage1.Visible = False
        panPage2.Visible = False
        panPage3.Visible = False
        panPage4.Visible = False
        panPage5.Visible = False
        panPage6.Visible = False
        panPage8.Visible = False
        panPage7.Visible = False
        panPage9.Visible = False
        panPage10.Visible = False
        panPage11.Visible = False

        ' Se which page of the wizard is to be activated.
        Select Case intPageNumber
            Case 1
                panHeader.Visible = False
                cmdNext.Enabled = True
                cmdBack.Enabled = False
                cmdCancel.Enabled = True
                panPage1.Visible = True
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
                ' On the progress page, Back and Cancel stay disabled for the whole run. DoWork
                ' re-enables Next, now labelled Finish, when it ends.
                cmdBack.Enabled = False
                cmdCancel.Enabled = False
                panPage11.Visible = True
        End Select

        ' Page work runs on every activation, including Back, so each page recomputes its state
        ' from the current choices.
        DoPageWork(intPageNumber)
    End Sub

    ' Do the work for the page that's being shown next.
    Private Sub DoPageWork(ByVal intPageNumber As Integer)
        If intPageNumber <> 1 Then gpbLineBottom.BackColor = Me.BackColor

        Select Case intPageNumber
            Case 1
                ' Update the welcome label.
                lblWelcome.Text = String.Format("Welcome to the {0}", Me.ApplicationProductName)
                lblPage1Text.Text = String.Format("This Wizard will help you configure the PINpass settings for an Fenrirex user account.{0}{1}", vbNewLine, vbNewLine) & _
                                    "Individual PINpass user settings can also be accessed from the PINpass user account properties tab."
                lblContinue.Text = "To continue, click Next."
                Me.TopMost = False
            Case 2
                lblHeaderHeading.Text = "Static PIN method"
                lblHeaderText.Text = "What method do you wish to use to create a PIN for the user, if any?"
                If rbtPINisADpassword.Visible Then
                    lblPage2Text.Text = "The users AD password can be used instead of a PIN or the administrator can manually specify a PIN. Alternatively, a PIN can be automatically generated or not required at all for OTP only validation."
                Else
                    lblPage2Text.Text = "The administrator can manually specify a PIN. Alternatively, a PIN can be automatically generated or not required at all for OTP only validation."
                End If

                ' The same rule is kept in the PIN-method CheckedChanged handler. Both must agree
                ' on which methods skip page 5.
                If rbtAutoGenerate.Checked Or rbtPINisADpassword.Checked Or rbtNoPIN.Checked Then
                    _skipPage5 = True
                ElseIf rbtManualSpecified.Checked Then
                    _skipPage5 = False
                End If

                ' Forcing a PIN change has no meaning when the PIN is the AD password or when no
                ' PIN is used.
                chkUserMustChangePIN.Enabled = Not (rbtPINisADpassword.Checked) And Not (rbtNoPIN.Checked)

            Case 3
                lblHeaderHeading.Text = "PINpass user detail distribution method"
                lblHeaderText.Text = "What method do you wish to use to distribute the new PINpass details to the user?"
                lblPage3Text.Text = "PINpass user details and usage instructions can be sent to the user via email or physical letter if required."

                grbEmail.Enabled = False
                rbtNoUserDetails.Enabled = False
                rbtEmailUserDetails.Enabled = False
                rbtPrintUserDetails.Enabled = False

                ' With a generated PIN, "don't output" stays disabled, so the new PIN can only
                ' reach the user by letter or email. If printing and email are both unavailable,
                ' no option is enabled and Next stays off.
                If rbtAutoGenerate.Checked Then
                    rbtNoUserDetails.Enabled = False
                ElseIf rbtManualSpecified.Checked Or rbtPINisADpassword.Checked Or rbtNoPIN.Checked Then
                    rbtNoUserDetails.Enabled = True
                End If

                ' Printing requires the Print Spooler service to be running. Its status is read
                ' again on every visit.
                If IsServiceRunning("Spooler") Then
                    rbtPrintUserDetails.Enabled = True
                Else
                    lblPrintEmailStatus.Text = "Note: Printing cannot be used as the Print Spooler service is not running."
                End If

                ' Email requires the SMTP server, port and from-address to all be set.
                If (Not String.IsNullOrEmpty(_globalSettings.SMTPServer1) And Not String.IsNullOrEmpty(_globalSettings.SMTPPort1) And Not String.IsNullOrEmpty(_globalSettings.SMTPFromAddress)) Then
                    grbEmail.Enabled = True
                    rbtEmailUserDetails.Enabled = True
                Else
                    If rbtEmailUserDetails.Checked Then rbtNoUserDetails.Checked = True

                    lblPrintEmailStatus.Text = "Note: Email cannot be used as the SMTP server settings have not been configured."
                End If

                ' With several accounts the shared box is emptied and disabled. Addresses then
                ' come from each account, taking the secondary address when the checkbox is ticked
                ' and it is valid, otherwise the primary.
                If Me.AccountDirectPaths.Length = 1 Then
                    If Me.chkUseSecondaryEmailAddress.Visible And Me.chkUseSecondaryEmailAddress.Checked Then
                        txtEmailAddress.Text = _user.MailAddress2
                    Else
                        txtEmailAddress.Text = _user.MailAddress
                    End If
                Else
                    txtEmailAddress.Text = String.Empty
                    txtEmailAddress.Enabled = False
                End If

                ' Each visit re-selects the first available option in the order email, print,
                ' none, replacing any earlier choice. Setting Checked also fires the
                ' CheckedChanged handler.
                If rbtEmailUserDetails.Enabled Then
                    rbtEmailUserDetails.Checked = True
                ElseIf rbtPrintUserDetails.Enabled Then
                    rbtPrintUserDetails.Checked = True
                ElseIf rbtNoUserDetails.Enabled Then
                    rbtNoUserDetails.Checked = True
                End If

                If rbtNoUserDetails.Checked Or rbtPrintUserDetails.Checked Then
                    grbEmail.Enabled = False
                    cmdNext.Enabled = True
                ElseIf rbtEmailUserDetails.Checked Then
                    grbEmail.Enabled = True

                    ' A disabled address box means several accounts are selected. Each account's
                    ' own address is used in DoWork, so a disabled box counts as valid.
                    If rbtEmailUserDetails.Checked And txtEmailAddress.TextLength > 0 Then
                        If Fenrirex.Core.User.IsEmailAddressFormat(txtEmailAddress.Text) Then
                            cmdNext.Enabled = True
                        Else
                            cmdNext.Enabled = False
                        End If
                    ElseIf rbtEmailUserDetails.Checked And txtEmailAddress.Enabled = False Then
                        cmdNext.Enabled = True
                    Else
                        cmdNext.Enabled = False
                    End If
                Else
                    cmdNext.Enabled = False
                End If

                ' The template page is needed only when letters are printed or emailed.
                If rbtNoUserDetails.Checked Then
                    _skipPage8 = True
                Else
                    _skipPage8 = False
                End If
            Case 5
                lblHeaderHeading.Text = "Create new static Personal Identification Number (PIN)"
                lblHeaderText.Text = "Enable or Disable, and set a new PIN for the user account."
                lblPage5Text.Text = "Stricter security can be achieved by requiring a user to enter a static PIN together with their OTP." & _
                "The PIN can be entered before, after or in the middle of the OTP code." & vbNewLine & vbNewLine & _
                "To require a user to use a PIN, enter a PIN in both boxes."

                If rbtAutoGenerate.Checked Then
                    lblPINInfo.Text = "A " & _globalSettings.PinPassPINMinLength.ToString & " digit PIN will be randomly generated."
                Else
                    lblPINInfo.Text = "Minimum PIN Length is " & _globalSettings.PinPassPINMinLength.ToString & " digits between 0 and 9."
                End If

                If rbtAutoGenerate.Checked Then
                    ' No need to check PIN, hide it
                    txtPIN1.Enabled = False
                    txtPIN2.Enabled = False
                    lblPIN1.Enabled = False
                    lblPIN2.Enabled = False
                ElseIf rbtManualSpecified.Checked Then
                    ' Display it in case user wishes to check it
                    txtPIN1.Enabled = True
                    txtPIN2.Enabled = True
                    lblPIN1.Enabled = True
                    lblPIN2.Enabled = True
                End If

                ' Both boxes must match, and the PIN must be at least the global minimum length,
                ' or be generated, or be empty while the policy does not enforce a PIN. For
                ' example, with a minimum of 4, "1234" passes but "123" does not.
                If ((txtPIN1.Text.Length >= _globalSettings.PinPassPINMinLength) Or rbtAutoGenerate.Checked Or (txtPIN1.Text.Length = 0 And Not _globalSettings.PinPassPINEnforced)) And txtPIN1.Text = txtPIN2.Text Then
                    _newPIN = txtPIN1.Text
                    cmdNext.Enabled = True
                Else
                    cmdNext.Enabled = False
                End If

            Case 6
                lblHeaderHeading.Text = "PINpass user options"
                lblHeaderText.Text = "Configure the PINpass settings for the user account."
                lblPage6Text.Text = "The following settings will be applied to the user account." & vbNewLine & "These settings can be changed later on via the user account properties."

                If rbtNoPIN.Checked Or rbtPINisADpassword.Checked Then
                    chkUserMustChangePIN.Enabled = False
                    chkUserMustChangePIN.Checked = False
                End If

            Case 7
                lblHeaderHeading.Text = "Multi-Factor Token Delivery Settings"
                lblHeaderText.Text = "Select the delivery type to be used for Multi-Factor tokens."
                lblPage7Text.Text = "A Multi-Factor token challenge can be delivered to a device via SMS or email or can be remotely generated via a soft token. SMS and email tokens can be sent instantly (Real-Time) or in advance (Pre-Send). Tokens sent in advance can be given a time to live before they expire."

                Select Case cmbDelivery.SelectedIndex
                    Case 1
                        ' _user is Nothing when several accounts are selected, so this check
                        ' covers a single account only. DoWork repeats it per account and falls
                        ' back to no delivery.
                        If Not _user Is Nothing AndAlso String.IsNullOrEmpty(_user.MobileNumber) Then
                            MmcMessageBox("The current user account does not have a Cell / Mobile Phone number configured." & vbNewLine &
                                "Add a Cell / Mobile Phone number or select an alternative delivery method.",
                                MessageBoxIcon.Exclamation,
                                Me)
                            cmbDelivery.SelectedIndex = 0
                        End If
                    Case 2
                        ' On entering page 7, email delivery needs the primary address. The
                        ' dropdown handler and DoWork also accept a secondary address.
                        If Not _user Is Nothing AndAlso String.IsNullOrEmpty(_user.MailAddress) Then
                            MmcMessageBox("The current user account does not have an email address configured." & vbNewLine &
                                "Add an email address or select an alternative delivery method.",
                                MessageBoxIcon.Exclamation,
                                Me)
                            cmbDelivery.SelectedIndex = 0
                        End If
                End Select

                cmbQueueType.Enabled = cmbDelivery.SelectedIndex > 0

                ' A lifespan applies only to tokens queued in advance (Pre-Send) and actually
                ' delivered.
                nudTokenLifespan.Enabled = cmbQueueType.SelectedIndex = 1 And cmbDelivery.SelectedIndex > 0
            Case 8
                lblHeaderHeading.Text = "HTML Template"
                lblHeaderText.Text = "Select a HTML file to be used as a template."
                lblPage8Text.Text = "A PINpass HTML template can be customised as needed to conform to corporate standards. This wizard will dynamically edit the comment placeholders in the template if they exist."
                If rbtPrintUserDetails.Checked Then
                    lblPage8Text.Text = "A letter will be printed for each user selected to be provisioned. The letter will be based upon the HTML template specified."
                Else
                    lblPage8Text.Text = "An email will be sent to each user selected to be provisioned. The email will be based upon the HTML template specified."
                End If
                'Try to locate the HTML Template file in the program folder
                If String.IsNullOrEmpty(ThreadSafe.GetControlText(txtHTMLTemplatePath)) Then
                    Try
                        Dim HTMLTemplateList As New List(Of String)
                        ' GetFiles searches only the program folder itself, not subfolders. Any
                        ' exception here, including a failed folder lookup, is reported with the
                        ' registry message below.
                        HTMLTemplateList.AddRange(Directory.GetFiles(Common.GetProgramFolder, "*.html"))
                        If HTMLTemplateList.Count = 1 Then
                            'If just one file, pick that one
                            ThreadSafe.SetControlText(txtHTMLTemplatePath, HTMLTemplateList.Item(0))
                        ElseIf HTMLTemplateList.Count > 1 Then
                            'Attempt to choose the best template
                            For Each HTMLTemplate As String In HTMLTemplateList
                                ' The whole path, upper-cased, is tested, so folder names count as
                                ' well. A candidate must contain PINPASS and must not contain
                                ' -SOURCE. No-PIN then needs OTPONLY, AD password needs PASSWORD,
                                ' and manual or generated PIN needs PINTEMPLATE. The first match
                                ' in GetFiles order wins. With no match the box stays empty.
                                If HTMLTemplate.ToUpper.Contains("PINPASS") And Not HTMLTemplate.ToUpper.Contains("-SOURCE") Then
                                    If rbtNoPIN.Checked AndAlso HTMLTemplate.ToUpper.Contains("OTPONLY") Then
                                        ThreadSafe.SetControlText(txtHTMLTemplatePath, HTMLTemplate)
                                        Exit For
                                    ElseIf rbtPINisADpassword.Checked AndAlso HTMLTemplate.ToUpper.Contains("PASSWORD") Then
                                        ThreadSafe.SetControlText(txtHTMLTemplatePath, HTMLTemplate)
                                        Exit For
                                    ElseIf rbtManualSpecified.Checked OrElse rbtAutoGenerate.Checked Then
                                        If HTMLTemplate.ToUpper.Contains("PINTEMPLATE") Then
                                            ThreadSafe.SetControlText(txtHTMLTemplatePath, HTMLTemplate)
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                        End If
                        ' Next depends only on a path having been picked. When nothing matches,
                        ' the box stays empty and Next is disabled.
                        cmdNext.Enabled = Not String.IsNullOrEmpty(ThreadSafe.GetControlText(txtHTMLTemplatePath))
                    Catch ex As Exception
                        cmdNext.Enabled = False
                        MmcMessageBox("Unable to locate the ProgramFolder location in the registry." & vbNewLine & _
                            "Please contact Fenrirex for support.", _
                            MessageBoxIcon.Error, _
                            Me.ApplicationProductName, _
                            Me)
                    End Try
                Else
                    ' A path already present, from Browse or an earlier visit, enables Next
                    ' without checking it again.
                    cmdNext.Enabled = True
                End If
            Case 10
                lblHeaderHeading.Text = "Apply the configuration?"
                lblHeaderText.Text = "Are you ready to apply the PINpass user information to the directory?"
                lblPage10Text.Text = "The " & Me.ApplicationProductName & " has gathered all the information required to update the PINpass user information in the directory." & _
                    vbNewLine & vbNewLine & "Click Next to apply the configuration changes."
                cmdNext.Text = "&Next >"
            Case 11
                lblHeaderHeading.Text = "Directory update"
                lblHeaderText.Text = "The user account is being updated with the new PINpass user information."
                lblPage11Text.Text = "Update Progress..."
                ' Next is disabled for the duration of the run. The Finish click that follows
                ' moves to page 12, which closes the wizard.
                ThreadSafe.SetControlEnabled(cmdNext, False)
                ThreadSafe.SetControlText(cmdNext, "&Finish")

                ' Printing runs DoWork on the UI thread because DoWork drives webLetterBrowser
                ' directly, with no ThreadSafe wrapper, and a WebBrowser control may only be used
                ' on the thread that created it. Every other output choice runs DoWork on a worker
                ' thread.
                If ThreadSafe.GetRadioButtonChecked(rbtPrintUserDetails) Then
                    'Set the browser to allow navigation
                    webLetterBrowser.AllowNavigation = True

                    'Blank out the last webpage
                    webLetterBrowser.Navigate("about:blank")
                    webLetterBrowser.Document.Write("")

                    ' The page setup chosen once here applies to every letter printed in this run.
                    webLetterBrowser.ShowPageSetupDialog()

                    DoWork()
                Else
                    'Create the worker thread and start it.
                    Dim u As New Threading.Thread(AddressOf DoWork)
                    u.Name = "DoWork"
                    u.IsBackground = True
                    u.Priority = Threading.ThreadPriority.BelowNormal
                    u.Start()
                End If
            Case 4, 9
                ' Just pass through these pages.
            Case 12
                ' We finished all the steps. We can close the Wizard now.
                _flgFinishedWizard = True
                ' _flgFinishedWizard must be set before Close so that the Closing handler skips
                ' the cancel prompt.
                Me.DialogResult = DialogResult.OK
                Me.Close()
        End Select
    End Sub

    Private Sub DoWork()

        ' One progress step per account, whether the account succeeds or fails.
        ThreadSafe.SetProgressBarMaximum(prbProgress, Me.AccountDirectPaths.Length)

        Dim HTMLTemplate As String = ThreadSafe.GetControlText(txtHTMLTemplatePath)

        Dim HTMLPinPassLetter1 As Messages.HTMLPinPassLetter = Nothing

        Dim html, email As String

        For p As Integer = 0 To Me.AccountDirectPaths.Length - 1
            Dim loaded As Boolean = False

            ' We can use the account settings from the first page.
            If p = 0 AndAlso Me.AccountDirectPaths.Length = 1 Then
                loaded = True

            Else
                _user = New User(Me.AccountDirectPaths(p))
                Try
                    _user.LoadProtected()
                    loaded = True

                Catch ex As Exception
                    AddToProgress(String.Format("- An error occurred while loading user account information for {0}{1} from the directory.{2}{3}", _user.AccountName, _user.UPN, vbNewLine, ex.Message), True)
                    EventLog.WriteEntry(EventLogs.FenrirexMMC, String.Format("An error occurred while loading user account information for {0}{1} from the directory.{2}{3}", _user.AccountName, _user.UPN, vbNewLine, ex.Message), EventLogEntryType.Error, 3702, _user.AccountSid)
                End Try
            End If

            If loaded Then
                Dim Updated As Boolean = False
                Try
                    If _user.PinPassProvisioned Then
                        AddToProgress(String.Format("- Updating PinPass information for the user account ""{0}""...", _user.AccountName), False)
                    Else
                        'User is being provisioned
                        AddToProgress(String.Format("- Provisioning the user account ""{0}""...", _user.AccountName), False)
                    End If

                    'Update the user properties

                    'Set type of PINpass PIN
                    _user.PinPassPINisADpassword = False

                    'Determine if PIN is AD password, automatically generated, manually specified
                    'If the user account is "No PIN" then _newPin is null or empty
                    If ThreadSafe.GetRadioButtonChecked(rbtAutoGenerate) Then 'AutoPin
                        ' A fresh random PIN with the global minimum number of digits is generated
                        ' for each account. A manually specified PIN keeps the _newPIN captured on
                        ' page 5.
                        _newPIN = Fenrirex.PinPass.Engine.GenerateRandomPIN(_globalSettings.PinPassPINMinLength)
                    ElseIf ThreadSafe.GetRadioButtonChecked(rbtPINisADpassword) Then 'AD Password
                        _user.PinPassPINisADpassword = True
                        _newPIN = String.Empty
                        _user.PinPassPIN = _newPIN
                    ElseIf ThreadSafe.GetRadioButtonChecked(rbtNoPIN) Then 'No PIN Required - OTP Only
                        _newPIN = String.Empty
                        _user.PinPassPIN = _newPIN
                    End If

                    'Set the Remote Seed value
                    _user.EnableRemoteSeed = ThreadSafe.GetCheckBoxChecked(chkEnableRemoteSeed)

                    'Set the OTP Length
                    _user.PinPassOTPLength = ThreadSafe.GetControlValue(nudCodeLength)

                    'Set the Verification tokens per message
                    _user.PinPassTokensPerMessage = ThreadSafe.GetControlValue(nudTokensPerMessage)

                    'Generate the user OTP seed
                    _user.GenerateUserSeed(False)

                    'Set the PINpass PIN
                    If _user.PinPassPINisADpassword = False Then
                        If Not String.IsNullOrEmpty(_newPIN) Then
                            'Use manual or automatically generated PIN
                            _user.SetPinPassPIN(_newPIN, False)
                        Else
                            'Users without a PIN use a blank PIN where the user enters just their OTP
                            _user.SetPinPassPIN(_newPIN, False)
                        End If
                    End If

                    'Set the require user change static PIN flag
                    _user.PinPassPINMustChange = ThreadSafe.GetCheckBoxChecked(chkUserMustChangePIN)

                    'Enable account to use PINpass
                    If ThreadSafe.GetCheckBoxChecked(chkPinPassEnabled) Then
                        _user.EnablePinPass(False)
                    Else
                        _user.DisablePinPass(False)
                    End If

                    'Set the delivery type
                    Select Case ThreadSafe.GetComboBoxSelectedIndex(cmbDelivery)
                        Case 0 'No Delivery
                            _user.PinPassDelivery = DeliveryMethods.None
                            _user.PinPassQueueType = Nothing
                            _user.PinPassTokenLifespan = 1 'SMS and Email expire after 1 minutes for Multi-Factor soft token authentication
                        Case 1 'SMS Delivery
                            If String.IsNullOrEmpty(_user.MobileNumber) Then
                                'Delivery Method set to None as there is no mobile / cell phone number
                                AddToProgress(String.Format("- Warning: The user account ""{0}"" does not have a Cell / Mobile Phone number configured. Delivery type could not be set.", _user.AccountName), True)
                                _user.PinPassDelivery = DeliveryMethods.None
                                _user.PinPassQueueType = Nothing
                                _user.PinPassTokenLifespan = 1 'SMS and Email expire after 1 minutes for Multi-Factor soft token authentication
                            Else
                                ' Reaching this branch means the delivery index is 1 or 2, stored
                                ' as-is. The queue index is stored 1-based.
                                _user.PinPassDelivery = ThreadSafe.GetComboBoxSelectedIndex(cmbDelivery)
                                _user.PinPassQueueType = ThreadSafe.GetComboBoxSelectedIndex(cmbQueueType) + 1
                                _user.PinPassTokenLifespan = ThreadSafe.GetControlValue(nudTokenLifespan)
                            End If
                        Case 2 'Email Delivery
                            ' Email delivery accepts either the primary or the secondary address.
                            If String.IsNullOrEmpty(_user.MailAddress) AndAlso String.IsNullOrEmpty(_user.MailAddress2) Then
                                'Delivery Method set to None as there is no email address
                                AddToProgress(String.Format("- Warning: The user account ""{0}"" does not have an email address configured. Delivery type could not be set.", _user.AccountName), True)
                                _user.PinPassDelivery = DeliveryMethods.None
                                _user.PinPassQueueType = Nothing
                                _user.PinPassTokenLifespan = 1 'SMS and Email expire after 1 minutes for Multi-Factor soft token authentication
                            Else
                                _user.PinPassDelivery = ThreadSafe.GetComboBoxSelectedIndex(cmbDelivery)
                                _user.PinPassQueueType = ThreadSafe.GetComboBoxSelectedIndex(cmbQueueType) + 1
                                _user.PinPassTokenLifespan = ThreadSafe.GetControlValue(nudTokenLifespan)
                            End If
                    End Select

                    ' A Pre-Send token is sent before Save. If SendToken throws, Save is skipped,
                    ' the account is reported as not updated, and no letter is produced for it.
                    If _user.PinPassQueueType = QueueOptions.PreSend Then
                        _message.SendToken(_user)
                    End If

                    _user.Save(False)
                    ' Updated gates the letter, so an account whose save failed never gets a
                    ' printed or emailed letter.
                    Updated = True
                    AddToProgress("  Done.", True)

                Catch ex As Exception
                    AddToProgress(String.Concat(" ", ex.Message), True)
                    EventLog.WriteEntry(EventLogs.FenrirexMMC, String.Format("Unable to update PINpass information for the user account ""{0}"". {1}", _user.AccountName, ex.Message), EventLogEntryType.Warning, 2700, _user.AccountSid)
                End Try

                If ThreadSafe.GetRadioButtonChecked(rbtNoUserDetails) = False And Updated = True Then

                    HTMLTemplate = ThreadSafe.GetControlText(txtHTMLTemplatePath)

                    'Process the email personalisation
                    'Details to be included in the email / email Attachment
                    Dim email_addresses As String() = Nothing
                    If Me.AccountDirectPaths.Length = 1 Then
                        Try
                            If Fenrirex.Core.User.IsEmailAddressFormat(ThreadSafe.GetControlText(txtEmailAddress)) Then
                                email_addresses = ThreadSafe.GetControlText(txtEmailAddress).Split(";")
                            ElseIf String.IsNullOrEmpty(ThreadSafe.GetControlText(txtEmailAddress)) Then
                                ' A single empty entry keeps the letter loop running once, so a
                                ' printed letter is still produced without an address. With email
                                ' chosen, the empty entry fails IsEmailAddressFormat and is
                                ' reported as "No email address was found."
                                email_addresses = New String() {""}
                            Else
                                Throw New ApplicationException("Invalid email address format")
                            End If

                        Catch ex As Exception
                            AddToProgress(String.Format("  Error: Unable to process email address ({0}).", ThreadSafe.GetControlText(txtEmailAddress)), True)
                            email_addresses = New String() {""}
                        End Try
                    Else
                        Try
                            If ThreadSafe.GetCheckBoxChecked(chkUseSecondaryEmailAddress) AndAlso Fenrirex.Core.User.IsEmailAddressFormat(_user.MailAddress2) Then
                                email_addresses = _user.MailAddress2.Split(";")
                            End If

                            If email_addresses Is Nothing Then
                                If Fenrirex.Core.User.IsEmailAddressFormat(_user.MailAddress) Then
                                    email_addresses = _user.MailAddress.Split(";")
                                ElseIf String.IsNullOrEmpty(_user.MailAddress) Then
                                    email_addresses = New String() {""}
                                Else
                                    Throw New ApplicationException("Invalid email address format")
                                End If
                            End If

                        Catch ex As Exception
                            AddToProgress(String.Format("  Error: Unable to process email address ({0}).", _user.MailAddress), True)
                            email_addresses = New String() {""}
                        End Try
                    End If

                    For Each email In email_addresses
                        email = email.Trim
                        Try
                            ' The letter is rebuilt for each address so that EmailAddressTo
                            ' differs. All other fields come from the same account.
                            HTMLPinPassLetter1 = New Messages.HTMLPinPassLetter()

                            HTMLPinPassLetter1.SSPURL = _globalSettings.SspUrl
                            HTMLPinPassLetter1.AccountName = _user.AccountName
                            HTMLPinPassLetter1.FirstName = _user.FirstName
                            HTMLPinPassLetter1.LastName = _user.LastName
                            HTMLPinPassLetter1.PINisADpassword = _user.PinPassPINisADpassword
                            HTMLPinPassLetter1.EnableRemoteSeed = _user.EnableRemoteSeed
                            HTMLPinPassLetter1.RemoteSeed = _user.GetUserRemoteSeed

                            HTMLPinPassLetter1.DeliveryMethod = _user.PinPassDelivery
                            HTMLPinPassLetter1.MobileNumber = _user.MobileNumber

                            ' The PIN is read back from the account after SetPinPassPIN, so the
                            ' letter shows the PIN just set. It is empty for the AD-password and
                            ' no-PIN methods.
                            HTMLPinPassLetter1.PIN = _user.PinPassPIN

                            HTMLPinPassLetter1.EmailAddressTo = email
                            HTMLPinPassLetter1.HtmlTemplateFileName = HTMLTemplate

                            html = HTMLPinPassLetter1.RenderHtmlFromTemplate()
                        Catch ex As Exception
                            AddToProgress(String.Format("- Unable to generate letter for user account ""{0}"". {1}", _user.AccountName, ex.Message), True)
                            EventLog.WriteEntry(EventLogs.FenrirexMMC, String.Format("Unable to generate letter for user account ""{0}"". {1}", _user.AccountName, ex.Message), EventLogEntryType.Warning, 2701, _user.AccountSid)
                            ' An empty html skips output for this address only. The remaining
                            ' addresses are still tried.
                            html = String.Empty
                        End Try
                        If html.Length > 0 Then
                            If ThreadSafe.GetRadioButtonChecked(rbtPrintUserDetails) Then
                                ' Print it now.
                                AddToProgress(String.Format("- Creating print job for ""{0}""...", _user.AccountName), False)
                                Try
                                    ' OpenNew(True) replaces the previous letter so each print job
                                    ' holds only one account.
                                    webLetterBrowser.Document.OpenNew(True)
                                    webLetterBrowser.Document.Write(html)
                                    webLetterBrowser.Print()
                                    AddToProgress("  Done.", True)
                                Catch ex As Exception
                                    AddToProgress(String.Concat(" ", ex.Message), True)
                                    EventLog.WriteEntry(EventLogs.FenrirexMMC, String.Format("Unable to create print job for user account ""{0}"". {1}", _user.AccountName, ex.Message), EventLogEntryType.Warning, 2702, _user.AccountSid)
                                End Try
                            ElseIf ThreadSafe.GetRadioButtonChecked(rbtEmailUserDetails) And Fenrirex.Core.User.IsEmailAddressFormat(email) Then
                                ' Email it now.
                                Try
                                    AddToProgress(String.Format("- Sending email to ""{0}""...", email), False)

                                    _message.SendTo = email
                                    _message.DeliveryMethod = DeliveryMethods.Email
                                    If Not HTMLPinPassLetter1 Is Nothing Then
                                        _message.Subject = HTMLPinPassLetter1.EmailSubject
                                    End If
                                    _message.Body = html
                                    _message.SendMessage()
                                    ' Clear resets the shared Message before the next address or
                                    ' account.
                                    _message.Clear()

                                    AddToProgress("  Sent.", True)
                                Catch ex As Exception
                                    AddToProgress(String.Concat(" ", ex.Message), True)
                                    EventLog.WriteEntry(EventLogs.FenrirexMMC, String.Format("Unable to send email for ""{0}"" to ""{1}"". {2}", _user.AccountName, _user.MailAddress, ex.Message), EventLogEntryType.Warning, 2703, _user.AccountSid)
                                End Try
                            Else
                                AddToProgress(String.Format("- Unable to send email for user account ""{0}"". No email address was found.", _user.AccountName), True)
                                EventLog.WriteEntry(EventLogs.FenrirexMMC, String.Format("Unable to update user account ""{0}"". No email address was found.", _user.AccountName), EventLogEntryType.Warning, 2704, _user.AccountSid)
                            End If
                        End If
                    Next
                End If
            End If
            ' Increment the ProgressBar after each user is processed.
            ThreadSafe.DoProgressBarPerformStep(prbProgress)
        Next

        ' The log is copied to the event log before the completion lines are appended, so those
        ' lines appear only on screen.
        WriteProgressToEventLog(ThreadSafe.GetControlText(rtbProgress), 16000)

        AddToProgress("", True)
        AddToProgress(String.Format("The {0} is complete.", Me.ApplicationProductName), True)

        ' Re-enabling Next lets Finish move to page 12.
        ThreadSafe.SetControlEnabled(cmdNext, True)
    End Sub

    ''' <summary>
    ''' NewLine False leaves the line open so that a following "  Done." or "  Sent." lands on the
    ''' same line. For example: - Sending email to "x"...  Sent.
    ''' </summary>
    Friend Sub AddToProgress(ByVal UpdateText As String, Optional ByVal NewLine As Boolean = True)
        If NewLine Then UpdateText = UpdateText & vbNewLine
        ThreadSafe.SetAppendText(rtbProgress, UpdateText)
    End Sub

    ''' <summary>
    ''' Splits the log into event log entries of at most maxLength characters. Each break falls on
    ''' the last line feed within the limit, the line feed itself is dropped, and every entry gets
    ''' the same heading. For example, a 40000-character log becomes three entries.
    ''' </summary>
    Private Sub WriteProgressToEventLog(ByVal textBlock As String, ByVal maxLength As Integer)
        'SPLIT UP THE LOG IN CHUNKS OF 16000 CHARACTERS ACROSS NEW LINES
        Dim breakPoint As Integer
        Dim chunk As String
        While (textBlock.Length > maxLength)
            breakPoint = textBlock.LastIndexOf(vbLf, maxLength)
            chunk = textBlock.Substring(0, breakPoint)
            textBlock = textBlock.Substring(breakPoint + 1)
            EventLog.WriteEntry(EventLogs.FenrirexMMC, String.Format("Fenrirex PINpass User Management Wizard log:{0}{1}", vbNewLine, chunk), EventLogEntryType.Information, 1706)
        End While
        If textBlock.Length > 0 Then EventLog.WriteEntry(EventLogs.FenrirexMMC, String.Format("Fenrirex PINpass User Management Wizard log:{0}{1}", vbNewLine, textBlock), EventLogEntryType.Information, 1706)
    End Sub

    ' if the user clicks the Next button.
    Private Sub cmdNext_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdNext.Click
        ' Go to the next page.
        _currentPage += 1

        ' Check if next page is page2 and if it is to be skipped.
        If _currentPage = 2 And _skipPage2 Then
            ' If page 2 is to be skipped then got to page3.
            _currentPage += 1
        End If

        ' Check if next page is page3 and if it is to be skipped.
        If _currentPage = 3 And _skipPage3 Then
            ' If page 3 is to be skipped then got to page4.
            _currentPage += 1
        End If

        ' Check if next page is page4 and if it is to be skipped.
        If _currentPage = 4 And _skipPage4 Then
            ' If page 4 is to be skipped then got to page5.
            _currentPage += 1
        End If

        ' Check if next page is page5 and if it is to be skipped.
        If _currentPage = 5 And _skipPage5 Then
            ' If page 5 is to be skipped then got to page6.
            _currentPage += 1
        End If

        ' Check if next page is page6 and if it is to be skipped.
        If _currentPage = 6 And _skipPage6 Then
            ' If page 6 is to be skipped then got to page7.
            _currentPage += 1
        End If

        ' Check if next page is page7 and if it is to be skipped.
        If _currentPage = 7 And _skipPage7 Then
            ' If page 7 is to be skipped then got to page8.
            _currentPage += 1
        End If

        ' Check if next page is page8 and if it is to be skipped.
        If _currentPage = 8 And _skipPage8 Then
            ' If page 8 is to be skipped then got to page9.
            _currentPage += 1
        End If

        ' Check if next page is page9 and if it is to be skipped.
        If _currentPage = 9 And _skipPage9 Then
            ' If page 9 is to be skipped then got to page10.
            _currentPage += 1
        End If

        ' Check if next page is page10 and if it is to be skipped.
        If _currentPage = 10 And _skipPage10 Then
            ' If page 10 is to be skipped then got to page11.
            _currentPage += 1
        End If

        ' The skip checks run in ascending order, so one click passes over a run of skipped pages.
        ' For example, from page 3 with pages 4 and 5 skipped, the next page shown is 6. Back uses
        ' the same checks in descending order.
        ActivatePage(_currentPage)
    End Sub


    'Handling when the user clicks Back button.
    Private Sub cmbBack_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdBack.Click
        ' Go to the previous page.
        _currentPage -= 1

        ' Check if previous page is page10 and if it is to be skipped.
        If _currentPage = 10 And _skipPage10 Then
            ' If page 10 is to be skipped then got to page9.
            _currentPage -= 1
        End If

        ' Check if previous page is page9 and if it is to be skipped.
        If _currentPage = 9 And _skipPage9 Then
            ' If page 9 is to be skipped then got to page8.
            _currentPage -= 1
        End If

        ' Check if previous page is page8 and if it is to be skipped.
        If _currentPage = 8 And _skipPage8 Then
            ' If page 8 is to be skipped then got to page7.
            _currentPage -= 1
        End If

        ' Check if previous page is page7 and if it is to be skipped.
        If _currentPage = 7 And _skipPage7 Then
            ' If page 7 is to be skipped then got to page6.
            _currentPage -= 1
        End If

        ' Check if previous page is page6 and if it is to be skipped.
        If _currentPage = 6 And _skipPage6 Then
            ' If page 6 is to be skipped then got to page5.
            _currentPage -= 1
        End If

        ' Check if previous page is page5 and if it is to be skipped.
        If _currentPage = 5 And _skipPage5 Then
            ' If page 5 is to be skipped then got to page4.
            _currentPage -= 1
        End If

        ' Check if previous page is page4 and if it is to be skipped.
        If _currentPage = 4 And _skipPage4 Then
            ' If page 4 is to be skipped then got to page3.
            _currentPage -= 1
        End If

        ' Check if previous page is page3 and if it is to be skipped.
        If _currentPage = 3 And _skipPage3 Then
            ' If page 3 is to be skipped then got to page2.
            _currentPage -= 1
        End If

        ' Check if previous page is page2 and if it is to be skipped.
        If _currentPage = 2 And _skipPage2 Then
            ' If page 2 is to be skipped then got to page1.
            _currentPage -= 1
        End If

        ' Go to the previous page.
        ActivatePage(_currentPage)
    End Sub

#End Region 'Wizard Form + Navigation


#Region "Navigation Button Controls"

    ''' <summary>
    ''' The Closing handler decides whether the wizard really closes.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    'Keep the progress log scrolled to the end
    Private Sub rtbProgress_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles rtbProgress.TextChanged
        rtbProgress.SelectionStart = rtbProgress.TextLength
        rtbProgress.ScrollToCaret()
    End Sub

#End Region 'Navigation Button Controls


#Region "Wizard Page 3"
    ''' <summary>
    ''' An empty box leaves Next as it was. The radio-button handler and page 3 treat an empty box
    ''' as invalid.
    ''' </summary>
    Private Sub txtEmailAddress_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtEmailAddress.TextChanged
        If rbtEmailUserDetails.Checked And txtEmailAddress.TextLength > 0 Then
            If Fenrirex.Core.User.IsEmailAddressFormat(txtEmailAddress.Text) Then
                cmdNext.Enabled = True
            Else
                cmdNext.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs once for the button being unchecked and once for the one being checked. The outcome
    ''' depends only on the final state.
    ''' </summary>
    Private Sub rbtPrintUserDetails_rbtEmailUserDetails_NoUserDetails_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles rbtNoUserDetails.CheckedChanged, rbtPrintUserDetails.CheckedChanged, rbtEmailUserDetails.CheckedChanged
        'Set the next button to enabled if not choosing email.
        'If (email is chosen  and there is a value being entered) then
        '        set the next button status based upon validity of email address

        If rbtNoUserDetails.Checked Or rbtPrintUserDetails.Checked Then
            grbEmail.Enabled = False
            cmdNext.Enabled = True
        Else
            grbEmail.Enabled = True

            If rbtEmailUserDetails.Checked And Not String.IsNullOrEmpty(txtEmailAddress.Text) Then
                ' Email Address format 
                If Fenrirex.Core.User.IsEmailAddressFormat(txtEmailAddress.Text) Then
                    cmdNext.Enabled = True
                Else
                    cmdNext.Enabled = False
                End If
            ElseIf rbtEmailUserDetails.Checked And Not txtEmailAddress.Enabled Then
                'Selection is for Primary Email - no secondary email - when running for multiple users
                cmdNext.Enabled = True
            Else
                cmdNext.Enabled = False
            End If
        End If

        If rbtNoUserDetails.Checked Then
            _skipPage8 = True
        Else
            _skipPage8 = False
        End If
    End Sub

#End Region 'Wizard Page 3


#Region "Wizard Page 5"

    'PIN Generation - Enable PIN fields and rbts are changed
    Private Sub rbtPINisADpassword_rbtManualSpecified_rbtAutoGenerate_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles rbtNoPIN.CheckedChanged, rbtPINisADpassword.CheckedChanged, rbtManualSpecified.CheckedChanged, rbtAutoGenerate.CheckedChanged
        ' These handlers also fire during Load when a PIN method is pre-selected. Only a manually
        ' specified PIN shows page 5.
        If rbtAutoGenerate.Checked Or rbtPINisADpassword.Checked Or rbtNoPIN.Checked Then
            _skipPage5 = True
        ElseIf rbtManualSpecified.Checked Then
            _skipPage5 = False
        End If

        'The template type may have changed, so clear the HTML Template field completely
        ThreadSafe.SetControlText(txtHTMLTemplatePath, String.Empty)

        chkUserMustChangePIN.Enabled = Not (rbtPINisADpassword.Checked) And Not (rbtNoPIN.Checked)
        ' Any change of method re-ticks "must change PIN" when it is enabled, discarding an
        ' earlier untick.
        chkUserMustChangePIN.Checked = chkUserMustChangePIN.Enabled

        cmdNext.Enabled = True
    End Sub

#End Region 'Wizard Page 5


#Region "Wizard Page 8"

    Private Sub cmdBrowseTemplate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdBrowseTemplate.Click
        Dim _MMCRegistry As New Registry

        ofdHTMLTemplate.InitialDirectory = GetProgramFolder()
        ofdHTMLTemplate.ShowDialog()
        txtHTMLTemplatePath.Text = ofdHTMLTemplate.FileName
    End Sub

    Private Sub txtHTMLTemplatePath_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtHTMLTemplatePath.TextChanged

        ' Next requires a path to an existing file.
        If Not String.IsNullOrEmpty(txtHTMLTemplatePath.Text) AndAlso File.Exists(txtHTMLTemplatePath.Text) Then

            cmdNext.Enabled = True
        Else
            cmdNext.Enabled = False
        End If
    End Sub

#End Region 'Wizard Page 8


#Region "Wizard Page 6"

    Private Sub chkPinPassEnabled_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkPinPassEnabled.CheckedChanged
        'This controls the tickbox which sets if PINpass options are editable
        nudCodeLength.Enabled = chkPinPassEnabled.Checked
    End Sub

#End Region 'Wizard Page 6


#Region "Wizard Page 4: PIN Security"

    ''' <summary>
    ''' _newPIN changes only when both boxes match and PINError passes. Clearing errProvider on
    ''' every keystroke removes the Validating message as soon as the user edits.
    ''' </summary>
    Private Sub txtPIN1_txtPIN2_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtPIN2.TextChanged, txtPIN1.TextChanged
        ' Allow Next Button to be activated as soon as any form of validation done.
        If txtPIN1.Text = txtPIN2.Text Then
            If PINError() Then
                ' Cannot move 
                cmdNext.Enabled = False
            Else
                ' No error raised.
                _newPIN = txtPIN1.Text
                cmdNext.Enabled = True
            End If
        Else
            ' Cannot move to next page if PINs don't match.
            cmdNext.Enabled = False
        End If
        ' Clear error in case all errors resolved.
        errProvider.Clear()
    End Sub


    ' Returns True when the PIN is incorrect.
    Private Function PINError() As Boolean
        ' Reports an error for an empty PIN when the policy enforces one, a length from 1 to
        ' minimum-1, or text that IsNumeric rejects or that holds a character other than 0 to 9.
        ' For example, with a minimum of 4, "12", "12a4" and "12.5" fail and "1234" passes.
        If txtPIN1.Text.Length = 0 And _globalSettings.PinPassPINEnforced Then 'error with blank PIN
            Return True
        ElseIf txtPIN1.Text.Length > 0 And txtPIN1.Text.Length < _globalSettings.PinPassPINMinLength Then  '<- error when too few characters
            Return True
        ElseIf Not IsNumeric(txtPIN1.Text) OrElse txtPIN1.Text Like "*[!0-9]*" Then 'error with PIN not being a number
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' e.Cancel is never set, so focus is pulled back with Focus rather than by blocking
    ''' validation.
    ''' </summary>
    Private Sub txtPIN1_Validating(ByVal sender As Object, ByVal e As CancelEventArgs) Handles txtPIN1.Validating
        'GET POLICY FOR: Minimum Web PIN Length
        If CType(sender, TextBox).Text.Length = 0 And _globalSettings.PinPassPINEnforced Then 'error with blank PIN        
            errProvider.SetError(CType(sender, TextBox), "The policy requires a PIN to be set and no PIN was provided.")
            CType(sender, TextBox).Focus()
            CType(sender, TextBox).SelectAll()

        ElseIf CType(sender, TextBox).Text.Length > 0 And CType(sender, TextBox).Text.Length < _globalSettings.PinPassPINMinLength Then    '<- error when too few characters
            errProvider.SetError(CType(sender, TextBox), "The specified PIN must be at least " & _globalSettings.PinPassPINMinLength.ToString & " digits long.")
            CType(sender, TextBox).Focus()
            CType(sender, TextBox).SelectAll()
        Else
            errProvider.Clear()
        End If
    End Sub

#End Region 'Wizard Page 4: PIN Security


#Region "Wizard Page 7 - Delivery Type"

    Private Sub cmbDelivery_SelectedIndexChanged(ByVal sender As ComboBox, ByVal e As EventArgs) Handles cmbDelivery.SelectedIndexChanged
        ' The checks run only when the user changed the selection. Programmatic changes during
        ' Load, on page 7 and here (index 0) show no message box, and index 0 needs no check.
        If sender.Focused Then
            Select Case cmbDelivery.SelectedIndex
                Case 1 'SMS Delivery 
                    If Not _user Is Nothing AndAlso String.IsNullOrEmpty(_user.MobileNumber) Then
                        MmcMessageBox("The current user account does not have a Cell / Mobile Phone number configured." & vbNewLine &
                            "Add a Cell / Mobile Phone number or select an alternative delivery method.",
                            MessageBoxIcon.Exclamation,
                            Me)
                        cmbDelivery.SelectedIndex = 0
                    End If
                Case 2
                    If Not _user Is Nothing AndAlso String.IsNullOrEmpty(_user.MailAddress) AndAlso String.IsNullOrEmpty(_user.MailAddress2) Then
                        MmcMessageBox("The current user account does not have an email address configured." & vbNewLine &
                            "Add an email address or select an alternative delivery method.",
                            MessageBoxIcon.Exclamation,
                            Me)
                        cmbDelivery.SelectedIndex = 0
                    End If
            End Select
        End If

        cmbQueueType.Enabled = cmbDelivery.SelectedIndex > 0
        nudTokenLifespan.Enabled = cmbQueueType.SelectedIndex = 1 And cmbDelivery.SelectedIndex > 0
        nudTokensPerMessage.Enabled = chkPinPassEnabled.Checked And cmbQueueType.SelectedIndex = 1 And cmbDelivery.SelectedIndex > 0
    End Sub

#End Region ' Wizard Page 7 - Delivery Type

#Region "Wizard Page 7 - Queue Type"

    Private Sub cmbQueueType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbQueueType.SelectedIndexChanged
        ' Changing the queue type resets the values. Pre-Send gives a lifespan of 1 (days) and 3
        ' codes per message. Real-Time gives the global real-time lifespan (minutes) and 1 code.
        If cmbQueueType.SelectedIndex = 1 And cmbDelivery.SelectedIndex > 0 Then
            nudTokenLifespan.Enabled = True
            nudTokenLifespan.Value = 1
            nudTokensPerMessage.Enabled = True
            nudTokensPerMessage.Value = 3
            ' The same spin box holds either days or minutes, so this label is the only indication
            ' of the unit.
            lblDays.Text = "Days"
        Else
            nudTokenLifespan.Enabled = False
            ' Get the real time token lifespan
            nudTokenLifespan.Value = _globalSettings.RealTimeTokenLifespan
            nudTokensPerMessage.Enabled = False
            nudTokensPerMessage.Value = 1
            lblDays.Text = "Minutes"
        End If
    End Sub

#End Region ' Wizard Page 7 - Queue Type


#Region "WizardPage 3 - Delivery Method "
    ' SECONDARY EMAIL 
    Private Sub chkUseSecondaryEmailAddress_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseSecondaryEmailAddress.CheckedChanged
        ' _user is Nothing when several accounts are selected, so the shared address box stays
        ' empty.
        If Not _user Is Nothing Then
            If Me.chkUseSecondaryEmailAddress.Visible And Me.chkUseSecondaryEmailAddress.Checked Then
                Me.txtEmailAddress.Text = _user.MailAddress2
            Else
                Me.txtEmailAddress.Text = _user.MailAddress
            End If
        End If
    End Sub

#End Region ' Wizard Page 3 - Delivery Method 

End Class
