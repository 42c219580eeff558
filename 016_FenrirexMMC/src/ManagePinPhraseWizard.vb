' A multi-page WinForms wizard that applies PINphrase settings to one or more directory accounts,
' given by their paths, and then optionally prints or emails each user a letter built from an HTML
' template. The Load handler reads global settings and, for a single account, the stored user
' values into the controls. Next and Back move _currentPage and jump over pages whose skip flag is
' set; ActivatePage shows the matching panel and DoPageWork fills its text and decides whether
' Next is enabled. Page 11 collects the answers into _newAnswers and runs DoWork, which saves each
' account and delivers letters, reporting through rtbProgress. Page 12 marks the wizard finished
' and closes it, and _user, _newAnswers and _message are shared by all these steps.
Imports System.ComponentModel
Imports System.IO
Imports System.ServiceProcess
Imports System.Threading
Imports Fenrirex.Core
Imports Fenrirex.Core.Messages
Imports Fenrirex.Core.Common
Imports Fenrirex.PinPhrase

Public Class ManagePinPhraseWizard

#Region "Fields (18)"

    ''' <summary>
    ''' Set by the caller before showing the form; an empty value is replaced with a default title
    ''' at load.
    ''' </summary>
    Private _ApplicationProductName As String

    ''' <summary>
    ''' One path puts the wizard in single-account mode, where _user is loaded at form load and
    ''' reused by DoWork; with several paths DoWork loads each account in turn.
    ''' </summary>
    Private _AccountDirectPaths() As String

    ''' <summary>
    ''' Runs from 1 to 12; pages 1 to 11 have panels, while 12 has none and only finishes the
    ''' wizard.
    ''' </summary>
    Private _currentPage As Integer = 1
    ''' <summary>
    ''' Set on page 12 so that the Closing handler disposes the user without asking for
    ''' confirmation.
    ''' </summary>
    Private _flgFinishedWizard As Boolean
    ''' <summary>
    ''' Set when the account fails to load, so that the Closing handler lets the form close with no
    ''' prompt.
    ''' </summary>
    Private _flgCloseNow As Boolean
    ''' <summary>
    ''' When a skip flag is set, Next and Back pass over that page. Pages 5 and 9 are always
    ''' skipped, pages 4, 7 and 8 are switched on and off by the choices made, and flags 2, 3, 6 and
    ''' 10 are never set in this class.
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
    ''' Loaded once at form load in single-account mode; in multi-account mode DoWork replaces it
    ''' with each account it processes, so after the run it holds the last account.
    ''' </summary>
    Private _user As User
    Private _globalSettings As GlobalSettings
    ''' <summary>
    ''' Answers indexed like the global question list; page 11 fills it from the grid rows, and in
    ''' auto-generate mode DoWork replaces it for each account with a fresh array holding only a
    ''' random first answer.
    ''' </summary>
    Private _newAnswers() As String
    ''' <summary>
    ''' A single message object serves every email in the run; DoWork clears it after each send.
    ''' </summary>
    Private _message As Fenrirex.Core.Message

#End Region

#Region "Properties (2)"

    ''' <summary>
    ''' Gets or sets the ApplicationProductName property.
    ''' </summary>
    ''' <value>Set the ApplicationProductName property with the application product name.</value>
    ''' <returns>The ApplicationProductName string.</returns>
    Public Property ApplicationProductName() As String
        Get
            Return _ApplicationProductName
        End Get

        Set(ByVal value As String)
            _ApplicationProductName = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the AccountDirectPaths property.
    ''' </summary>
    ''' <value>Set the AccountDirectPaths property with the DirectPath of the System.DirectoryServices.DirectoryEntry object.</value>
    ''' <returns>The AccountDirectPath string array.</returns>
    Public Property AccountDirectPaths() As String ()
        Get
            Return _AccountDirectPaths
        End Get

        Set(ByVal value As String ())
            _AccountDirectPaths = value
        End Set
    End Property

#End Region

#Region "Methods (23)"

    Private Sub frmWizard_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If String.IsNullOrEmpty(ApplicationProductName) Then
            ApplicationProductName = "Fenrirex Wizard"
        End If
        Me.Text = ApplicationProductName
        ' An empty path array stops the load with an exception.
        If AccountDirectPaths.Length = 0 Then
            Throw New ApplicationException("The AccountName property must be set before the form can be loaded.")
        End If
        InitSizes()
        _skipPage5 = True
        _skipPage9 = True

        ' The code length is limited to 3 to 10 digits here, and the maximum may be lowered below
        ' once the stored answers are known.
        nudCodeLength.Minimum = 3
        nudCodeLength.Maximum = 10
        _globalSettings = Singleton.Instance.GetGlobalSettings

        ' Only a single account has its current values shown; with several accounts the defaults
        ' below are used.
        If AccountDirectPaths.Length = 1 Then
            _user = New User(AccountDirectPaths(0))

            Try
                _user.LoadProtected()
            Catch ex As Exception
                ThreadSafe.MmcMessageBox("An error occurred while loading user account information from the directory. Run the User Account Management Wizard to repair the account." + vbNewLine + vbNewLine + ex.Message, MessageBoxIcon.Warning, ApplicationProductName, Me)
                ' Flags the failure so that the Closing handler skips the cancel prompt.
                _flgCloseNow = True
                Me.Close()
            End Try

            ' The secondary address option can only be ticked when the account has a second
            ' address.
            chkUseSecondaryEmailAddress.Enabled = Not String.IsNullOrEmpty(_user.MailAddress2)
            chkUseSecondaryEmailAddress.Text = "Use Secondary Email Address"

            If _user.PinPhraseProvisioned Then
                chkPinPhraseEnabled.Checked = _user.PinPhraseEnabled()
                chkUserMustChangeAnswers.Checked = _user.PinPhraseAnswersMustChange
                chkEnable2FA.Checked = _user.PinPhraseEnable2FA
                chkRequire2FA.Checked = _user.PinPhraseRequire2FA
                ' The OTP length is kept below the shortest stored answer. Example: a shortest
                ' answer of 7 allows at most 6 digits. A shortest answer of 3 or less leaves no
                ' room for the minimum of 3, so the account is shown as disabled. Above 10 the
                ' maximum stays 10.
                Dim shortestAnswerLength As Integer = PinPhrase.Engine.GetShortestAnswerLength(_user.PinPhraseAnswers)
                If shortestAnswerLength <= 10 Then
                    If shortestAnswerLength - 1 >= 3 Then
                        nudCodeLength.Maximum = shortestAnswerLength - 1
                    Else
                        chkPinPhraseEnabled.Checked = False
                    End If
                End If
                ' A stored code length of 0 means the full answer is used, so the digit controls
                ' are greyed out.
                If _user.PinPhraseCodeLength = 0 Then
                    chkUseFullAnswer.Checked = True
                    lblCodeLength.Enabled = False
                    nudCodeLength.Enabled = False
                    lblDigits.Enabled = False
                Else
                    Try
                        lblCodeLength.Enabled = True
                        nudCodeLength.Enabled = True
                        lblDigits.Enabled = True
                        ' Setting a value outside Minimum to Maximum makes the NumericUpDown
                        ' throw, so the minimum is used instead. Example: a stored length of 8
                        ' with a shortest answer of 6 gives a maximum of 5, and the value falls
                        ' back to 3.
                        nudCodeLength.Value = _user.PinPhraseCodeLength
                    Catch ex As Exception
                        nudCodeLength.Value = nudCodeLength.Minimum
                    End Try
                End If
            Else
                ' Defaults for an account that has no PINphrase provisioned yet.
                chkPinPhraseEnabled.Checked = True
                chkUserMustChangeAnswers.Checked = True
                chkEnable2FA.Checked = False
                chkRequire2FA.Checked = False
                chkUseFullAnswer.Checked = False
                nudCodeLength.Value = 3
            End If

            ' The delivery list index equals the stored delivery value, while the queue type is
            ' stored one-based and shown zero-based (a stored 2 shows as index 1); DoWork adds the
            ' 1 back when saving.
            cmbDelivery.SelectedIndex = _user.PinPhraseDelivery
            cmbQueueType.SelectedIndex = _user.PinPhraseQueueType - 1

            ' This runs after the queue type selection has fired its handler, which may already
            ' have set the lifespan to a default, so the stored lifespan replaces it; a value
            ' outside the control's range falls back to 1.
            Try
                nudTokenLifespan.Value = _user.PinPhraseTokenLifespan
            Catch ex As Exception
                nudTokenLifespan.Value = 1
            End Try
            Dim userAnswers As String()
            userAnswers = _user.GetPinPhraseAnswers
            ' One grid row for each global question, showing the text after "<->" beside the
            ' user's answer. A question with no such separator, or with no matching answer, raises
            ' an exception that is swallowed, so that question gets no row.
            For i = 0 To _globalSettings.PinPhraseQuestions.Length - 1
                Try
                    dgvQA.Rows.Add(Split(_globalSettings.PinPhraseQuestions(i), "<->")(1), userAnswers(i))
                Catch ex As Exception

                End Try
            Next
        Else
            ' Several accounts cannot share manually typed answers, so only auto-generation is
            ' allowed and page 4 is skipped.
            chkEnable2FA.Checked = False
            chkUserMustChangeAnswers.Checked = True
            rbtAutoGenerate.Checked = True
            rbtManualSpecified.Enabled = False
        End If
        ' When nothing is selected, the first item of each list is used.
        If String.IsNullOrEmpty(cmbDelivery.Text) Then
            cmbDelivery.Text = cmbDelivery.Items(0)
        End If
        If String.IsNullOrEmpty(cmbQueueType.Text) Then
            cmbQueueType.Text = cmbQueueType.Items(0)
        End If
        ' The secondary address option appears only when a custom email attribute is configured,
        ' and the email group box is resized to fit it.
        If String.IsNullOrEmpty(_globalSettings.ADEmailAddressCustomAttribute) Then
            chkUseSecondaryEmailAddress.Visible = False
            grbEmail.Height = 81
        Else
            chkUseSecondaryEmailAddress.Visible = True
            grbEmail.Height = 100
        End If

        ' Created once and reused for every email DoWork sends.
        _message = New Fenrirex.Core.Message()

        ActivatePage(_currentPage)
    End Sub

    ''' <summary>
    ''' After a load failure the form closes with no prompt, and after Finish the user object is
    ''' disposed. While page 11 still updates the accounts, the close is cancelled. Otherwise the
    ''' administrator must confirm, and answering No cancels the close.
    ''' </summary>
    Private Sub frmWizard_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If Not _flgCloseNow Then
            If _flgFinishedWizard Then
                If _user IsNot Nothing Then
                    _user.Dispose()
                End If
                ' DialogResult was already set to OK on page 12, so here the form is only hidden.
                Me.Hide()
            ElseIf _currentPage = 11 AndAlso Not cmdNext.Enabled Then
                ' DoWork is still saving and mailing with the user object.
                e.Cancel = True
            Else
                Dim dlgMessage As DialogResult
                dlgMessage = ThreadSafe.MmcMessageBox("Are you sure want to cancel the Wizard?", MessageBoxIcon.Question, MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button2, ApplicationProductName, Me)
                If dlgMessage = Windows.Forms.DialogResult.Yes Then
                    If _user IsNot Nothing Then
                        _user.Dispose()
                    End If
                    ' Confirming the cancel gives the caller a Cancel result.
                    Me.DialogResult = Windows.Forms.DialogResult.Cancel
                Else
                    e.Cancel = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hides every page panel, shows the requested one with its header and button states, then runs
    ''' that page's logic. Page 1 has no header and no Back button, and page 11 turns off Back and
    ''' Cancel so the run cannot be left. Page 12 matches no case, so every panel stays hidden while
    ''' DoPageWork closes the form.
    ''' </summary>
    Private Sub ActivatePage(ByVal intPageNumber As Integer)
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
        Select Case intPageNumber
            Case 1
                panHeader.Visible = False
                cmdNext.Enabled = True
                cmdBack.Enabled = False
                cmdCancel.Enabled = True
                panPage1.Visible = True
                ' On the welcome page the bottom line takes the panel colour; DoPageWork gives it
                ' back the form colour on every other page.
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
                cmdBack.Enabled = False
                cmdCancel.Enabled = False
                panPage11.Visible = True
        End Select
        DoPageWork(intPageNumber)
    End Sub

    ''' <summary>
    ''' Fills the text of the page being entered and re-checks its inputs, leaving cmdNext enabled
    ''' only when the page is complete. Page 11 starts the update and page 12 closes the form; pages
    ''' 5 and 9 have no case because they are always skipped.
    ''' </summary>
    Private Sub DoPageWork(ByVal intPageNumber As Integer)
        If intPageNumber <> 1 Then gpbLineBottom.BackColor = Me.BackColor

        Select Case intPageNumber
            Case 1
                Me.lblWelcome.Text = "Welcome to the " + ApplicationProductName
                Me.lblPage1Text.Text = "This Wizard will help you configure the PINphrase settings for an Fenrirex user account." + vbNewLine + vbNewLine + "Individual PINphrase user settings can also be accessed from the PINphrase user account properties tab."
                Me.lblContinue.Text = "To continue, click Next."
                Me.TopMost = False
                Return
            Case 2
                Me.lblHeaderHeading.Text = "Memorable Answers creation method"
                Me.lblHeaderText.Text = "What method do you wish to use to create answers for the user?"
                Me.lblPage2Text.Text = "A new initial answer can be automatically selected or the administrator can manually specify answers for the user."
                ' The skip flag for page 4 is set again on arrival, in addition to the radio
                ' button handler, so it matches the current choice even if no change event fired.
                If rbtAutoGenerate.Checked Then
                    _skipPage4 = True
                ElseIf rbtManualSpecified.Checked Then
                    _skipPage4 = False
                End If

            Case 3
                Me.lblHeaderHeading.Text = "PINphrase user detail distribution method"
                Me.lblHeaderText.Text = "What method do you wish to use to distribute the new PINphrase details to the user?"
                Me.lblPage3Text.Text = "PINphrase user details (Answers etc.) and usage instructions can be sent to the user via email or physical letter if required."
                ' All delivery choices start disabled and are enabled below only when they can be
                ' used.
                grbEmail.Enabled = False
                rbtNoUserDetails.Enabled = False
                rbtEmailUserDetails.Enabled = False
                rbtPrintUserDetails.Enabled = False

                If rbtAutoGenerate.Checked Then
                    rbtNoUserDetails.Visible = False
                    rbtNoUserDetails.Enabled = False
                ElseIf rbtManualSpecified.Checked Then
                    rbtNoUserDetails.Visible = True
                    rbtNoUserDetails.Enabled = True
                End If

                ' Printing is offered only when the check on the "Spooler" service passes.
                If IsServiceRunning("Spooler") Then
                    rbtPrintUserDetails.Enabled = True
                Else
                    lblPrintEmailStatus.Text = "Note: Printing cannot be used as the Print Spooler service is not running."
                End If

                ' Email needs the first SMTP server, its port and a sender address all configured;
                ' if any is missing and email was selected, the choice moves to "no details".
                If Not String.IsNullOrEmpty(_globalSettings.SMTPServer1) And Not String.IsNullOrEmpty(_globalSettings.SMTPPort1) And Not String.IsNullOrEmpty(_globalSettings.SMTPFromAddress) Then
                    grbEmail.Enabled = True
                    rbtEmailUserDetails.Enabled = True
                Else
                    If rbtEmailUserDetails.Checked Then
                        rbtNoUserDetails.Checked = True
                    End If
                    lblPrintEmailStatus.Text = "Note: Email cannot be used as the SMTP server settings have not been configured."
                End If

                ' A single account shows its primary or secondary address for editing. With
                ' several accounts the box is cleared and disabled, and DoWork reads each
                ' account's own address instead.
                If AccountDirectPaths.Length = 1 Then
                    If chkUseSecondaryEmailAddress.Visible And chkUseSecondaryEmailAddress.Checked Then
                        txtEmailAddress.Text = _user.MailAddress2
                    Else
                        txtEmailAddress.Text = _user.MailAddress
                    End If
                Else
                    txtEmailAddress.Text = String.Empty
                    txtEmailAddress.Enabled = False
                End If

                ' Every time page 3 is entered the choice is reset in the order email, print,
                ' none. Example: with SMTP configured but the spooler stopped, email is selected.
                If rbtEmailUserDetails.Enabled Then
                    rbtEmailUserDetails.Checked = True
                ElseIf rbtPrintUserDetails.Enabled Then
                    rbtPrintUserDetails.Checked = True
                ElseIf rbtNoUserDetails.Enabled Then
                    rbtNoUserDetails.Checked = True
                End If

                ' Next rules: print or none always continue. Email needs a valid address in the
                ' box, or a disabled box in multi-account mode.
                If rbtNoUserDetails.Checked Or rbtPrintUserDetails.Checked Then
                    grbEmail.Enabled = False
                    cmdNext.Enabled = True
                ElseIf rbtEmailUserDetails.Checked Then
                    Me.grbEmail.Enabled = True
                    If rbtEmailUserDetails.Checked And txtEmailAddress.TextLength > 0 Then
                        If User.IsEmailAddressFormat(txtEmailAddress.Text) Then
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

                ' Without delivery there is no letter, so the template page 8 is skipped.
                If rbtNoUserDetails.Checked Then
                    _skipPage8 = True
                Else
                    _skipPage8 = False
                End If

            Case 4
                Me.lblHeaderHeading.Text = "Memorable Answers"
                Me.lblHeaderText.Text = "Complete the answers to the questions which are specific to the user."
                Me.lblPage4Text.Text = "Answer a minimum of " + _globalSettings.PinPhraseMinNumberOfQuestions.ToString() + " questions from the list below. Each answer must be at least " + _globalSettings.PinPhraseMinAnswerLength.ToString() + " characters long. Note: All spaces will be removed."
                If _globalSettings.PinPhraseMinNumberOfQuestions = 1 Then
                    Me.lblPage4Text.Text = Me.lblPage4Text.Text.Replace("questions", "question")
                End If

                Me.cmdNext.Enabled = True
                Dim numberOfAnswers As Integer
                ' Counts rows whose answer, with spaces removed, reaches the minimum length; empty
                ' cells are ignored, but any answer that is too short disables Next at once.
                ' Example: with a minimum length of 4, "a b c" counts as 3 characters and blocks
                ' the page.
                For Each row As DataGridViewRow In dgvQA.Rows
                    If row.Cells(1).Value IsNot Nothing Then
                        If row.Cells(1).Value.ToString.Replace(" ", "").Length >= _globalSettings.PinPhraseMinAnswerLength Then
                            numberOfAnswers += 1
                        Else
                            cmdNext.Enabled = False
                            Exit For
                        End If
                    End If
                Next
                If numberOfAnswers < _globalSettings.PinPhraseMinNumberOfQuestions Then
                    cmdNext.Enabled = False
                End If

            Case 6
                Me.lblHeaderHeading.Text = "PINphrase user options"
                Me.lblHeaderText.Text = "Configure the PINphrase settings for the user account."
                Me.lblPage6Text.Text = "The following settings will be applied to the user account." + vbNewLine + "These settings can be changed later on via the user account properties."
                ' Two-factor options need PINphrase to be enabled, and Enable also needs an Mfa
                ' licence.
                chkUserMustChangeAnswers.Enabled = chkPinPhraseEnabled.Checked
                chkEnable2FA.Enabled = chkPinPhraseEnabled.Checked And Singleton.Instance.GetLicenceManager.HasLicence(LicenceProducts.Mfa)
                If chkEnable2FA.Enabled Then
                    chkRequire2FA.Enabled = chkEnable2FA.Checked
                Else
                    chkRequire2FA.Enabled = False
                End If
                ' The token delivery page 7 is shown only when two-factor is ticked.
                _skipPage7 = Not chkEnable2FA.Checked

            Case 7
                Me.lblHeaderHeading.Text = "Multi-Factor Token Delivery Settings"
                Me.lblHeaderText.Text = "Select the delivery type to be used for Multi-Factor tokens."
                Me.lblPage7Text.Text = "A Multi-Factor token challenge can be delivered to a device via SMS or email. SMS and email tokens can be sent instantly (Real-Time) or in advance (Pre-Send). Tokens sent in advance can be given a time to live before they expire."
                ' Repeats the checks of the delivery list handler on entry, because that handler
                ' only prompts for changes the user makes; here the Email case checks only the
                ' primary address.
                Select Case cmbDelivery.SelectedIndex
                    Case DeliveryMethods.None
                        If chkRequire2FA.Checked Then
                            Dim UserResponse As DialogResult = ThreadSafe.MmcMessageBox("Require Multi-Factor Authentication has been enabled which is incompatible with Delivery Method set to No delivery." & vbNewLine & vbNewLine & "Do you want to disable 'Require Multi-Factor Authentication'?", MessageBoxIcon.Question, "Update setting", Me)
                            If UserResponse = Windows.Forms.DialogResult.Yes Then
                                chkRequire2FA.Checked = False
                                Me.cmdNext.Enabled = True
                            Else
                                Me.cmdNext.Enabled = False
                            End If
                        End If
                    Case DeliveryMethods.SMS
                        If _user IsNot Nothing AndAlso String.IsNullOrEmpty(_user.MobileNumber) Then
                            ThreadSafe.MmcMessageBox("The current user account does not have a Cell / Mobile Phone number configured." & vbNewLine & "Add a Cell / Mobile Phone number or select an alternative delivery method.", MessageBoxIcon.Exclamation, Me)
                            Me.cmdNext.Enabled = False
                        Else
                            Me.cmdNext.Enabled = True
                        End If
                    Case DeliveryMethods.Email
                        If _user IsNot Nothing AndAlso String.IsNullOrEmpty(_user.MailAddress) Then
                            ThreadSafe.MmcMessageBox("The current user account does not have an email address configured." & vbNewLine & "Add an email address or select an alternative delivery method.", MessageBoxIcon.Exclamation, Me)
                            Me.cmdNext.Enabled = False
                        Else
                            Me.cmdNext.Enabled = True
                        End If
                End Select
                ' Queue type needs a delivery other than the first entry, and the lifespan can
                ' only be edited for queue index 1.
                cmbQueueType.Enabled = cmbDelivery.SelectedIndex > 0
                nudTokenLifespan.Enabled = cmbQueueType.SelectedIndex = 1 And cmbDelivery.SelectedIndex > 0

            Case 8
                Me.lblHeaderHeading.Text = "HTML Template"
                Me.lblHeaderText.Text = "Select a HTML file to be used as a template."

                Me.lblPage8Text.Text = "A PINphrase HTML template can be customised as needed to conform to corporate standards. This wizard will dynamically edit the comment placeholders in the template if they exist."
                If rbtPrintUserDetails.Checked Then
                    Me.lblPage8Text.Text = "A letter will be printed for each user selected to be provisioned. The letter will be based upon the HTML template specified."
                Else
                    Me.lblPage8Text.Text = "An email will be sent to each user selected to be provisioned. The email will be based upon the HTML template specified."
                End If
                ' When no template has been chosen, one is looked for in the program folder: a
                ' single .html file is used as it is, and among several the first whose path
                ' contains "PINPHRASE" but not "-SOURCE", ignoring case, is used. Example:
                ' "PinPhrase.html" beside "PinPhrase-Source.html" picks the first. If nothing
                ' matches, the box stays empty and Next stays disabled.
                If String.IsNullOrEmpty(txtHTMLTemplatePath.Text) Then
                    Try
                        Dim htmlFiles As List(Of String) = New List(Of String)
                        htmlFiles.AddRange(Directory.GetFiles(Common.GetProgramFolder, "*.html"))
                        If htmlFiles.Count = 1 Then
                            ThreadSafe.SetControlText(txtHTMLTemplatePath, htmlFiles(0))
                        ElseIf htmlFiles.Count > 1 Then
                            For Each htmlFile As String In htmlFiles
                                If htmlFile.ToUpper.Contains("PINPHRASE") And Not htmlFile.ToUpper.Contains("-SOURCE") Then
                                    ThreadSafe.SetControlText(txtHTMLTemplatePath, htmlFile)
                                    Exit For
                                End If
                            Next
                        End If
                        Me.cmdNext.Enabled = Not String.IsNullOrEmpty(ThreadSafe.GetControlText(txtHTMLTemplatePath))
                    Catch ex As Exception
                        Me.cmdNext.Enabled = False
                        ThreadSafe.MmcMessageBox("Unable to locate the ProgramFolder location in the registry." & vbNewLine & "Please contact Fenrirex for support.", MessageBoxIcon.Error, Me.ApplicationProductName, Me)
                    End Try
                Else
                    Me.cmdNext.Enabled = True
                End If

            Case 10
                Me.lblHeaderHeading.Text = "Apply the configuration?"
                Me.lblHeaderText.Text = "Are you ready to apply the PINphrase user information to the directory?"
                Me.lblPage10Text.Text = "The " + ApplicationProductName + " has gathered all the information required to update the PINphrase user information in the directory." + vbNewLine + vbNewLine + "Click Next to apply the configuration changes."
                ' Restores the button caption, because page 11 changes it to Finish.
                Me.cmdNext.Text = "&Next >"

            Case 11
                Me.lblHeaderHeading.Text = "Directory update"
                Me.lblHeaderText.Text = "The user account is being updated with the new PINphrase user information."
                Me.lblPage11Text.Text = "Update Progress..."
                ' Next stays disabled until DoWork enables it at the end, and it then reads Finish
                ' and leads to page 12. While it is disabled the Closing handler refuses to close
                ' the form.
                ThreadSafe.SetControlEnabled(cmdNext, False)
                ThreadSafe.SetControlText(cmdNext, "&Finish")

                ' The array is sized to the question list and filled by grid row position with
                ' spaces removed; rows with empty cells leave their entry Nothing.
                ReDim _newAnswers(_globalSettings.PinPhraseQuestions.Length - 1)

                Dim x As Integer
                For Each row As DataGridViewRow In dgvQA.Rows
                    If row.Cells(1).Value IsNot Nothing Then
                        _newAnswers(x) = row.Cells(1).Value.ToString.Replace(" ", "")
                    End If
                    x += 1
                Next

                ' DoWork prints through webLetterBrowser directly, so for printing it runs on this
                ' thread after the page setup dialog. For email it runs on a background thread and
                ' reaches the controls through ThreadSafe.
                If ThreadSafe.GetRadioButtonChecked(rbtPrintUserDetails) Then
                    'Prepare the web browser control to output the letter html
                    webLetterBrowser.AllowNavigation = True
                    'Load a blank page so urls are resolved correctly
                    webLetterBrowser.Navigate("about:blank")
                    webLetterBrowser.Document.Write("")
                    webLetterBrowser.ShowPageSetupDialog()
                    DoWork()
                Else
                    Dim workerThread As New Thread(AddressOf DoWork)
                    workerThread.Name = "DoWork"
                    ' A background thread does not keep the process alive if the form's thread
                    ' ends.
                    workerThread.IsBackground = True
                    workerThread.Priority = ThreadPriority.BelowNormal

                    'Run the secondary thread
                    workerThread.Start()
                End If

            Case 12

                ' Reached by clicking Finish; setting the flag first lets the Closing handler skip
                ' its prompt.
                _flgFinishedWizard = True
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
        End Select
    End Sub

    ''' <summary>
    ''' Processes every account path in order: it loads the account, applies the wizard settings,
    ''' saves, then builds and prints or emails a letter for each recipient. Progress lines go to
    ''' rtbProgress, failures also go to the event log, and the progress bar steps once per account
    ''' whatever the outcome. At the end the log text is copied to the event log and Next is enabled
    ''' again.
    ''' </summary>
    Private Sub DoWork()

        ThreadSafe.SetProgressBarMaximum(prbProgress, AccountDirectPaths.Length)
        Dim htmlTemplateLetters As HtmlPinPhraseLetter = Nothing
        Dim letterBody As String
        Dim genericDict As Fenrirex.Core.Dictionary = Nothing
        If ThreadSafe.GetRadioButtonChecked(rbtAutoGenerate) Then
            Try
                genericDict = New Fenrirex.Core.Dictionary()
                genericDict.MinimumWordLength = _globalSettings.PinPhraseMinAnswerLength
                genericDict.Load(Common.GetProgramFolder & "dictionary.txt")
                AddToProgress("- The dictionary has been loaded.")
            Catch ex As Exception
                AddToProgress(String.Concat("- An error occurred while loading the dictionary.txt file. " & vbNewLine, ex.Message))
                ThreadSafe.SetControlEnabled(cmdNext, True)
                Exit Sub
            End Try
        End If
        For i = 0 To AccountDirectPaths.Length - 1
            Dim bolUserLoaded As Boolean = False

            ' A single account reuses the _user loaded at form load; otherwise each path is loaded
            ' here. An account that fails to load is logged under event ID 3702 and skipped.
            If i = 0 AndAlso AccountDirectPaths.Length = 1 Then
                bolUserLoaded = True
            Else
                _user = New User(AccountDirectPaths(i))
                Try
                    _user.LoadProtected()
                    bolUserLoaded = True
                Catch ex As Exception
                    AddToProgress(String.Format("- An error occurred while loading user account information for {0}{1} from the directory.{2}{3}", _user.AccountName, _user.UPN, vbNewLine, ex.Message))
                    EventLog.WriteEntry(EventLogs.FenrirexMMC, String.Format("An error occurred while loading user account information for {0}{1} from the directory.{2}{3}", _user.AccountName, _user.UPN, vbNewLine, ex.Message), EventLogEntryType.Error, 3702, _user.AccountSid)
                End Try
            End If

            If bolUserLoaded Then
                Dim userSuccess As Boolean = False
                Try
                    If _user.PinPhraseProvisioned Then
                        AddToProgress(String.Format("- Updating PinPhrase information for the user account ""{0}""...", _user.AccountName), False)
                    Else
                        AddToProgress(String.Format("- Provisioning the user account ""{0}""...", _user.AccountName), False)
                    End If

                    ' Each account gets its own random word as the first answer, and the other
                    ' entries stay Nothing.
                    If ThreadSafe.GetRadioButtonChecked(rbtAutoGenerate) Then
                        ReDim _newAnswers(_globalSettings.PinPhraseQuestions.Length - 1)
                        _newAnswers(0) = genericDict.GetRandomWord()
                    End If

                    _user.PinPhraseEnable2FA = ThreadSafe.GetCheckBoxChecked(chkEnable2FA)
                    _user.PinPhraseRequire2FA = ThreadSafe.GetCheckBoxChecked(chkRequire2FA)
                    ' These changes are made on the object in this order and are written to the
                    ' directory only by Save below.
                    _user.GenerateUserSeed(False)

                    If ThreadSafe.GetCheckBoxChecked(chkPinPhraseEnabled) Then
                        _user.EnablePinPhrase(False)
                    Else
                        _user.DisablePinPhrase(False)
                    End If
                    ' An exception from SetPinPhraseAnswers is ignored, and the remaining settings
                    ' are still saved.
                    Try
                        _user.SetPinPhraseAnswers(_newAnswers, ThreadSafe.GetRadioButtonChecked(rbtAutoGenerate))
                    Catch ex As Exception
                    End Try
                    _user.PinPhraseAnswersMustChange = ThreadSafe.GetCheckBoxChecked(chkUserMustChangeAnswers)

                    ' A code length of 0 means the full answer, the same convention the Load
                    ' handler reads.
                    If ThreadSafe.GetCheckBoxChecked(chkUseFullAnswer) Then
                        _user.PinPhraseCodeLength = 0
                    Else
                        _user.PinPhraseCodeLength = CInt(ThreadSafe.GetControlValue(nudCodeLength))
                    End If

                    ' No delivery resets the queue type to None and the lifespan to 1. SMS or
                    ' Email falls back to the same values, with a warning, when the account lacks
                    ' a mobile number or any email address; otherwise the queue index is stored
                    ' one-based.
                    Select Case ThreadSafe.GetComboBoxSelectedIndex(cmbDelivery)
                        Case DeliveryMethods.None
                            _user.PinPhraseDelivery = DeliveryMethods.None
                            _user.PinPhraseQueueType = QueueOptions.None
                            _user.PinPhraseTokenLifespan = 1
                        Case DeliveryMethods.SMS
                            If String.IsNullOrEmpty(_user.MobileNumber) Then
                                AddToProgress(String.Format("- Warning: The user account ""{0}"" does not have a Cell / Mobile Phone number configured. Delivery type could not be set.", _user.AccountName), True)
                                _user.PinPhraseDelivery = DeliveryMethods.None
                                _user.PinPhraseQueueType = QueueOptions.None
                                _user.PinPhraseTokenLifespan = 1
                            Else
                                _user.PinPhraseDelivery = ThreadSafe.GetComboBoxSelectedIndex(cmbDelivery)
                                _user.PinPhraseQueueType = ThreadSafe.GetComboBoxSelectedIndex(cmbQueueType) + 1
                                _user.PinPhraseTokenLifespan = CInt(ThreadSafe.GetControlValue(nudTokenLifespan))
                            End If
                        Case DeliveryMethods.Email
                            If String.IsNullOrEmpty(_user.MailAddress) AndAlso String.IsNullOrEmpty(_user.MailAddress2) Then
                                AddToProgress(String.Format("- Warning: The user account ""{0}"" does not have an email address configured. Delivery type could not be set.", _user.AccountName), True)
                                _user.PinPhraseDelivery = DeliveryMethods.None
                                _user.PinPhraseQueueType = QueueOptions.None
                                _user.PinPhraseTokenLifespan = 1
                            Else
                                _user.PinPhraseDelivery = ThreadSafe.GetComboBoxSelectedIndex(cmbDelivery)
                                _user.PinPhraseQueueType = ThreadSafe.GetComboBoxSelectedIndex(cmbQueueType) + 1
                                _user.PinPhraseTokenLifespan = CInt(ThreadSafe.GetControlValue(nudTokenLifespan))
                            End If
                    End Select

                    ' userSuccess becomes True only after Save, so letters go only to accounts
                    ' whose settings were written.
                    _user.Save(False)
                    userSuccess = True
                    AddToProgress("  Done.")
                Catch ex As Exception
                    AddToProgress(" " + ex.Message)
                    EventLog.WriteEntry(EventLogs.FenrirexMMC, String.Format("Unable to update PINphrase information for the user account ""{0}"". {1}", _user.AccountName, ex.Message), EventLogEntryType.Warning, 2700, _user.AccountSid)
                End Try

                If Not ThreadSafe.GetRadioButtonChecked(rbtNoUserDetails) And userSuccess Then
                    Dim htmlTemplatePath As String = ThreadSafe.GetControlText(txtHTMLTemplatePath)
                    Dim toAddresses As String() = Nothing
                    ' In single-account mode the recipients come from the edited text box, split
                    ' on ";". An empty box gives one empty recipient, so a letter is still printed
                    ' once, while email then reports that no address was found.
                    If AccountDirectPaths.Length = 1 Then
                        Try
                            If User.IsEmailAddressFormat(ThreadSafe.GetControlText(txtEmailAddress)) Then
                                toAddresses = ThreadSafe.GetControlText(txtEmailAddress).Split(";"c)
                            ElseIf String.IsNullOrEmpty(ThreadSafe.GetControlText(txtEmailAddress)) Then
                                toAddresses = New String() {""}
                            Else
                                Throw New ApplicationException("Invalid email address format")
                            End If
                        Catch ex As Exception
                            AddToProgress(String.Format("  Error: Unable to process email address ({0}).", ThreadSafe.GetControlText(txtEmailAddress)))
                            toAddresses = New String() {""}
                        End Try
                    Else
                        Try
                            ' With several accounts the secondary address is used when chosen and
                            ' valid, otherwise the primary. A missing primary gives one empty
                            ' recipient, and a badly formed one is reported and also leaves one
                            ' empty recipient.
                            If ThreadSafe.GetCheckBoxChecked(chkUseSecondaryEmailAddress) AndAlso User.IsEmailAddressFormat(_user.MailAddress2) Then
                                toAddresses = _user.MailAddress2.Split(";"c)
                            End If
                            If toAddresses Is Nothing Then
                                If User.IsEmailAddressFormat(_user.MailAddress) Then
                                    toAddresses = _user.MailAddress.Split(";"c)
                                ElseIf String.IsNullOrEmpty(_user.MailAddress) Then
                                    toAddresses = New String() {""}
                                Else
                                    Throw New ApplicationException("Invalid email address format")
                                End If
                            End If
                        Catch ex As Exception
                            AddToProgress(String.Format("  Error: Unable to process email address ({0}).", _user.MailAddress))
                            toAddresses = New String() {""}
                        End Try
                    End If

                    For Each emailTo In toAddresses
                        emailTo = emailTo.Trim
                        Try
                            htmlTemplateLetters = New HtmlPinPhraseLetter
                            htmlTemplateLetters.SSPURL = _globalSettings.SspUrl
                            htmlTemplateLetters.AccountName = _user.AccountName
                            htmlTemplateLetters.FirstName = _user.FirstName
                            htmlTemplateLetters.LastName = _user.LastName
                            ' The code word is the text after "<->" in the first stored answer, in
                            ' upper case.
                            htmlTemplateLetters.Codeword = Split(_user.PinPhraseAnswers(0), "<->")(1).ToUpper
                            htmlTemplateLetters.DeliveryMethod = _user.PinPhraseDelivery
                            htmlTemplateLetters.MobileNumber = _user.MobileNumber
                            htmlTemplateLetters.EmailAddressTo = emailTo

                            htmlTemplateLetters.HtmlTemplateFileName = htmlTemplatePath

                            letterBody = htmlTemplateLetters.RenderHtmlFromTemplate
                        Catch ex As Exception
                            AddToProgress(String.Format("- Unable to generate letter for user account ""{0}"". {1}", _user.AccountName, ex.Message), True)
                            EventLog.WriteEntry(EventLogs.FenrirexMMC, String.Format("Unable to generate letter for user account ""{0}"". {1}", _user.AccountName, ex.Message), EventLogEntryType.Warning, 2701, _user.AccountSid)
                            letterBody = String.Empty
                        End Try

                        ' A letter that failed to render is neither printed nor sent.
                        If letterBody.Length > 0 Then
                            If ThreadSafe.GetRadioButtonChecked(rbtPrintUserDetails) Then
                                AddToProgress(String.Format("- Creating print job for ""{0}""...", _user.AccountName), False)
                                'Print the letter
                                Try

                                    webLetterBrowser.Document.OpenNew(True)
                                    webLetterBrowser.Document.Write(letterBody)
                                    webLetterBrowser.Print()
                                    AddToProgress("  Done.")
                                Catch ex As Exception
                                    AddToProgress(" " + ex.Message)
                                    EventLog.WriteEntry(EventLogs.FenrirexMMC, String.Format("Unable to create print job for user account ""{0}"". {1}", _user.AccountName, ex.Message), EventLogEntryType.Warning, 2702, _user.AccountSid)
                                End Try
                            ElseIf ThreadSafe.GetRadioButtonChecked(rbtEmailUserDetails) And User.IsEmailAddressFormat(emailTo) Then
                                Try
                                    'Send the letter
                                    AddToProgress(String.Format("- Sending email to ""{0}""...", emailTo), False)
                                    _message.SendTo = emailTo
                                    _message.DeliveryMethod = DeliveryMethods.Email
                                    If htmlTemplateLetters IsNot Nothing Then
                                        _message.Subject = htmlTemplateLetters.EmailSubject
                                    End If
                                    _message.Body = letterBody
                                    _message.SendMessage()
                                    _message.Clear()
                                    AddToProgress("  Sent.")
                                Catch ex As Exception
                                    AddToProgress(" " + ex.Message)
                                    ' The event log entry names the account's primary address,
                                    ' even when another recipient was used.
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

            ThreadSafe.DoProgressBarPerformStep(prbProgress)

        Next
        ' The full progress text goes to the event log in entries of at most 16000 characters.
        WriteProgressToEventLog(ThreadSafe.GetControlText(rtbProgress), 16000)
        AddToProgress("")
        AddToProgress("The " + ApplicationProductName + " is complete.")
        ThreadSafe.SetControlEnabled(cmdNext, True)
    End Sub

    ''' <summary>
    ''' Passing NewLine False lets a later call such as "  Done." finish the same progress line.
    ''' </summary>
    Friend Sub AddToProgress(ByVal UpdateText As String, Optional ByVal NewLine As Boolean = True)
        If NewLine Then
            UpdateText = UpdateText + vbNewLine
        End If
        ThreadSafe.SetAppendText(Me.rtbProgress, UpdateText)
    End Sub

    ''' <summary>
    ''' Writes the text as one or more Information entries under event ID 1705, each with the same
    ''' header line. Each cut is made at the last line feed within maxLength, and that line feed is
    ''' dropped. Example: 20000 characters with the last line feed in range at 15990 give a first
    ''' entry of characters 0 to 15989, and the remainder starts at 15991.
    ''' </summary>
    Private Sub WriteProgressToEventLog(textBlock As String, maxLength As Integer)
        Dim entryLimitPosition As Integer
        Dim entryLimitText As String
        'If there's more text than the event log limit, break it into smaller chunks
        While (textBlock.Length > maxLength)
            'Get the last newline position that falls within the size limit
            entryLimitPosition = textBlock.LastIndexOf(vbLf, maxLength)

            'Extract the text for the entry
            entryLimitText = textBlock.Substring(0, entryLimitPosition)

            'Remove it from the main text
            textBlock = textBlock.Substring(entryLimitPosition + 1)

            'Write out the text for the entry
            EventLog.WriteEntry(EventLogs.FenrirexMMC, String.Format("Fenrirex PINphrase User Management Wizard log:{0}{1}", vbNewLine, entryLimitText), EventLogEntryType.Information, 1705)
        End While
        'Write the rest to the event log
        If textBlock.Length > 0 Then
            EventLog.WriteEntry(EventLogs.FenrirexMMC, String.Format("Fenrirex PINphrase User Management Wizard log:{0}{1}", vbNewLine, textBlock), EventLogEntryType.Information, 1705)
        End If
    End Sub

    ''' <summary>
    ''' The checks run in rising order, so several skipped pages in a row are passed in one click.
    ''' Example: from page 6 with 2FA off and no delivery, page 7 becomes 8, then 9, then 10.
    ''' </summary>
    Private Sub cmdNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNext.Click
        _currentPage += 1
        'Code to deal with skipped pages
        If _currentPage = 2 And _skipPage2 = True Then _currentPage += 1
        If _currentPage = 3 And _skipPage3 = True Then _currentPage += 1
        If _currentPage = 4 And _skipPage4 = True Then _currentPage += 1
        If _currentPage = 5 And _skipPage5 = True Then _currentPage += 1
        If _currentPage = 6 And _skipPage6 = True Then _currentPage += 1
        If _currentPage = 7 And _skipPage7 = True Then _currentPage += 1
        If _currentPage = 8 And _skipPage8 = True Then _currentPage += 1
        If _currentPage = 9 And _skipPage9 = True Then _currentPage += 1
        If _currentPage = 10 And _skipPage10 = True Then _currentPage += 1

        ActivatePage(_currentPage)
    End Sub

    ''' <summary>
    ''' Mirrors cmdNext_Click in falling order, so going back from page 10 passes every skipped page
    ''' down to the nearest shown one.
    ''' </summary>
    Private Sub cmbBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBack.Click
        _currentPage -= 1
        'Code to deal with skipped pages
        If _currentPage = 10 And _skipPage10 = True Then _currentPage -= 1
        If _currentPage = 9 And _skipPage9 = True Then _currentPage -= 1
        If _currentPage = 8 And _skipPage8 = True Then _currentPage -= 1
        If _currentPage = 7 And _skipPage7 = True Then _currentPage -= 1
        If _currentPage = 6 And _skipPage6 = True Then _currentPage -= 1
        If _currentPage = 5 And _skipPage5 = True Then _currentPage -= 1
        If _currentPage = 4 And _skipPage4 = True Then _currentPage -= 1
        If _currentPage = 3 And _skipPage3 = True Then _currentPage -= 1
        If _currentPage = 2 And _skipPage2 = True Then _currentPage -= 1

        ActivatePage(_currentPage)
    End Sub

    ''' <summary>
    ''' Lays out the form at fixed sizes: a 500 by 360 client area, a 61-pixel header, page 1 at the
    ''' full 313 pixels, pages 2 to 11 at 253 pixels starting at Y 60 under the header, divider
    ''' lines at Y 56 and 311, and buttons at Y 328.
    ''' </summary>
    Private Sub InitSizes()
        Dim tmpLoc As Point
        Dim tmpSize As Size

        tmpSize.Width = 500
        tmpSize.Height = 360
        Me.ClientSize = tmpSize

        'Set Location Points
        tmpLoc.X = 0
        tmpLoc.Y = 0

        'Initialize Header Sizes
        tmpSize.Width = 500
        tmpSize.Height = 61
        panHeader.Size = tmpSize
        panHeader.Location = tmpLoc

        'Initialize Page1 Sizes
        tmpLoc.X = 0
        tmpLoc.Y = 0
        tmpSize.Width = 500
        tmpSize.Height = 313
        panPage1.Size = tmpSize
        panPage1.Location = tmpLoc

        'Initialize Page2Thru11 sizes
        tmpLoc.X = 0
        tmpLoc.Y = 60
        tmpSize.Width = 500
        tmpSize.Height = 253
        panPage2.Size = tmpSize
        panPage2.Location = tmpLoc
        panPage3.Size = tmpSize
        panPage3.Location = tmpLoc
        panPage4.Size = tmpSize
        panPage4.Location = tmpLoc
        panPage5.Size = tmpSize
        panPage5.Location = tmpLoc
        panPage6.Size = tmpSize
        panPage6.Location = tmpLoc
        panPage8.Size = tmpSize
        panPage8.Location = tmpLoc

        panPage7.Size = tmpSize
        panPage7.Location = tmpLoc
        panPage9.Size = tmpSize
        panPage9.Location = tmpLoc
        panPage10.Size = tmpSize
        panPage10.Location = tmpLoc
        panPage11.Size = tmpSize
        panPage11.Location = tmpLoc

        'Initialize Picture Sizes
        tmpLoc.X = 0
        tmpLoc.Y = 0
        tmpSize.Width = 164
        tmpSize.Height = 313
        picPage1.Size = tmpSize
        picPage1.Location = tmpLoc

        'Initialize gpbLineTop and gpbLineBottom sizes
        tmpSize.Width = Me.Width
        tmpSize.Height = 4
        tmpLoc.X = 0
        tmpLoc.Y = 56
        gpbLineTop.Size = tmpSize
        gpbLineTop.Location = tmpLoc
        tmpLoc.X = 0
        tmpLoc.Y = 311
        gpbLineBottom.Size = tmpSize
        gpbLineBottom.Location = tmpLoc

        'Set location points for Buttons
        tmpSize.Width = 75
        tmpSize.Height = 23
        cmdBack.Size = tmpSize
        cmdNext.Size = tmpSize
        cmdCancel.Size = tmpSize
        tmpLoc.X = 255
        tmpLoc.Y = 328
        cmdBack.Location = tmpLoc
        tmpLoc.X = 330
        cmdNext.Location = tmpLoc
        tmpLoc.X = 415
        cmdCancel.Location = tmpLoc

        Me.CenterToScreen()
    End Sub

    ''' <summary>
    ''' Closing goes through the Closing handler, which asks for confirmation or refuses during the
    ''' update.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Keeps the progress box scrolled to its newest line as DoWork appends text.
    ''' </summary>
    Private Sub rtbProgress_TextChanged(sender As Object, e As EventArgs) Handles rtbProgress.TextChanged
        rtbProgress.SelectionStart = rtbProgress.TextLength
        rtbProgress.ScrollToCaret()
    End Sub

    ''' <summary>
    ''' Re-checks the address as it is typed; an empty box leaves Next as it was.
    ''' </summary>
    Private Sub txtEmailAddress_TextChanged(sender As Object, e As EventArgs) Handles txtEmailAddress.TextChanged
        If rbtEmailUserDetails.Checked And txtEmailAddress.TextLength > 0 Then
            If User.IsEmailAddressFormat(txtEmailAddress.Text) Then
                cmdNext.Enabled = True
            Else
                cmdNext.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies the same Next rules as page 3 whenever a delivery choice changes, and keeps the
    ''' template page skipped when no details are sent.
    ''' </summary>
    Private Sub rbtPrintUserDetails_rbtEmailUserDetails_NoUserDetails_CheckedChanged(sender As Object, e As EventArgs) Handles rbtPrintUserDetails.CheckedChanged, rbtEmailUserDetails.CheckedChanged, rbtNoUserDetails.CheckedChanged
        If rbtNoUserDetails.Checked Or rbtPrintUserDetails.Checked Then
            grbEmail.Enabled = False
            cmdNext.Enabled = True
        Else
            grbEmail.Enabled = True
            If rbtEmailUserDetails.Checked And Not String.IsNullOrEmpty(txtEmailAddress.Text) Then
                If User.IsEmailAddressFormat(txtEmailAddress.Text) Then
                    cmdNext.Enabled = True
                Else
                    cmdNext.Enabled = False
                End If
            ElseIf rbtEmailUserDetails.Checked And txtEmailAddress.Enabled = False Then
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

    Private Sub rbtManualSpecified_rbtAutoGenerate_CheckedChanged(sender As Object, e As EventArgs) Handles rbtManualSpecified.CheckedChanged, rbtAutoGenerate.CheckedChanged
        If rbtAutoGenerate.Checked Then
            _skipPage4 = True
        ElseIf rbtManualSpecified.Checked Then
            _skipPage4 = False
        End If
    End Sub


    ''' <summary>
    ''' The chosen path is put in the text box, whose TextChanged handler decides whether Next is
    ''' enabled.
    ''' </summary>
    Private Sub cmdBrowseTemplate_Click(sender As Object, e As EventArgs) Handles cmdBrowseTemplate.Click
        Dim reg As New Registry()
        ofdHTMLTemplate.InitialDirectory = Common.GetProgramFolder()
        ofdHTMLTemplate.ShowDialog()
        txtHTMLTemplatePath.Text = ofdHTMLTemplate.FileName
    End Sub
    ''' <summary>
    ''' Next is allowed only when the template path points to an existing file.
    ''' </summary>
    Private Sub txtHTMLTemplatePath_TextChanged(sender As Object, e As EventArgs) Handles txtHTMLTemplatePath.TextChanged
        If Not String.IsNullOrEmpty(txtHTMLTemplatePath.Text) AndAlso File.Exists(txtHTMLTemplatePath.Text) Then
            Me.cmdNext.Enabled = True
        Else
            Me.cmdNext.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Require needs Enable, and page 7 is shown only when two-factor is enabled.
    ''' </summary>
    Private Sub chkEnable2FA_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnable2FA.CheckedChanged
        chkRequire2FA.Enabled = chkEnable2FA.Checked
        _skipPage7 = Not chkEnable2FA.Checked
    End Sub

    ''' <summary>
    ''' With the full answer in use, the digit count does not apply.
    ''' </summary>
    Private Sub chkUseFullAnswer_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseFullAnswer.CheckedChanged
        If chkUseFullAnswer.Checked Then
            lblCodeLength.Enabled = False
            nudCodeLength.Enabled = False
            lblDigits.Enabled = False
        Else
            lblCodeLength.Enabled = True
            nudCodeLength.Enabled = True
            lblDigits.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Turning PINphrase off also greys out the answer-change and code length options.
    ''' </summary>
    Private Sub chkPinPhraseEnabled_CheckedChanged(sender As Object, e As EventArgs) Handles chkPinPhraseEnabled.CheckedChanged
        chkUserMustChangeAnswers.Enabled = chkPinPhraseEnabled.Checked
        nudCodeLength.Enabled = chkPinPhraseEnabled.Checked
    End Sub

    ''' <summary>
    ''' When licensing or the PINphrase state disables Enable, Require is disabled as well.
    ''' </summary>
    Private Sub chkEnable2FA_EnabledChanged(sender As Object, e As EventArgs) Handles chkEnable2FA.EnabledChanged
        If chkEnable2FA.Enabled Then
            chkRequire2FA.Enabled = chkEnable2FA.Checked
        Else
            chkRequire2FA.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' The Focused check means only a change the user makes prompts; changes made by code, as in
    ''' the Load handler, skip the message boxes but still update the queue and lifespan controls.
    ''' Here either email address satisfies Email.
    ''' </summary>
    Private Sub cmbDelivery_SelectedIndexChanged(sender As ComboBox, e As EventArgs) Handles cmbDelivery.SelectedIndexChanged
        If sender.Focused Then
            Select Case cmbDelivery.SelectedIndex
                Case DeliveryMethods.None
                    If chkRequire2FA.Checked Then
                        Dim UserResponse As DialogResult = ThreadSafe.MmcMessageBox("Require Multi-Factor Authentication has been enabled which is incompatible with Delivery Method set to No delivery." & vbNewLine & vbNewLine & "Do you want to disable 'Require Multi-Factor Authentication'?", MessageBoxIcon.Question, "Update setting", Me)
                        If UserResponse = Windows.Forms.DialogResult.Yes Then
                            chkRequire2FA.Checked = False
                            Me.cmdNext.Enabled = True
                        Else
                            Me.cmdNext.Enabled = False
                        End If
                    End If
                Case DeliveryMethods.SMS
                    If _user IsNot Nothing AndAlso String.IsNullOrEmpty(_user.MobileNumber) Then
                        ThreadSafe.MmcMessageBox("The current user account does not have a Cell / Mobile Phone number configured." & vbNewLine & "Add a Cell / Mobile Phone number or select an alternative delivery method.", MessageBoxIcon.Exclamation, Me)
                        Me.cmdNext.Enabled = False
                    Else
                        Me.cmdNext.Enabled = True
                    End If
                Case DeliveryMethods.Email
                    If _user IsNot Nothing AndAlso String.IsNullOrEmpty(_user.MailAddress) AndAlso String.IsNullOrEmpty(_user.MailAddress2) Then
                        ThreadSafe.MmcMessageBox("The current user account does not have an email address configured." & vbNewLine & "Add an email address or select an alternative delivery method.", MessageBoxIcon.Exclamation, Me)
                        Me.cmdNext.Enabled = False
                    Else
                        Me.cmdNext.Enabled = True
                    End If
            End Select
        End If
        cmbQueueType.Enabled = cmbDelivery.SelectedIndex > 0
        nudTokenLifespan.Enabled = cmbQueueType.SelectedIndex = 1 And cmbDelivery.SelectedIndex > 0
    End Sub

    ''' <summary>
    ''' Queue index 1 with a delivery method measures the lifespan in days and resets it to 1. Any
    ''' other case disables it and uses the global real-time lifespan in minutes.
    ''' </summary>
    Private Sub cmbQueueType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbQueueType.SelectedIndexChanged
        If cmbQueueType.SelectedIndex = 1 And cmbDelivery.SelectedIndex > 0 Then
            nudTokenLifespan.Enabled = True
            nudTokenLifespan.Value = 1
            lblDays.Text = "Days"
        Else
            nudTokenLifespan.Enabled = False
            nudTokenLifespan.Value = _globalSettings.RealTimeTokenLifespan
            lblDays.Text = "Minutes"
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Next stays off while an answer is being edited; CellEndEdit decides again once the edit
    ''' ends.
    ''' </summary>
    Private Sub dgvQA_CellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs) Handles dgvQA.CellBeginEdit
        cmdNext.Enabled = False
    End Sub

    ''' <summary>
    ''' Strips spaces from valid answers, writes them back to the grid, and narrows the code length
    ''' maximum as the Load handler does. Example: "blue sky" and "cat3" give lengths 7 and 4, so
    ''' the maximum becomes 3. With no valid answers the shortest length stays 0 and PinPhrase is
    ''' unticked. A too-short answer stops the loop, leaving later rows unstripped.
    ''' </summary>
    Private Sub dgvQA_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles dgvQA.CellEndEdit
        cmdNext.Enabled = True
        Dim userAnswerList As New List(Of String)
        Dim newCodeLengthMax As Integer
        For Each row As DataGridViewRow In dgvQA.Rows
            If row.Cells(1).Value IsNot Nothing Then
                If row.Cells(1).Value.ToString.Replace(" ", "").Length >= _globalSettings.PinPhraseMinAnswerLength Then
                    row.Cells(1).Value = row.Cells(1).Value.ToString.Replace(" ", "")
                    userAnswerList.Add(row.Cells(1).Value)
                Else
                    cmdNext.Enabled = False
                    Exit For
                End If
            End If
        Next
        If userAnswerList.Count > 0 Then
            newCodeLengthMax = userAnswerList.Min(Function(s) s.Length)
        End If
        If newCodeLengthMax <= 10 Then
            If newCodeLengthMax - 1 >= 3 Then
                nudCodeLength.Maximum = newCodeLengthMax - 1
            Else
                chkPinPhraseEnabled.Checked = False
            End If
        End If
        If userAnswerList.Count < _globalSettings.PinPhraseMinNumberOfQuestions Then
            cmdNext.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Switches the shown address to match the checkbox when an account is loaded.
    ''' </summary>
    Private Sub chkUseSecondaryEmailAddress_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseSecondaryEmailAddress.CheckedChanged
        If _user IsNot Nothing Then
            If chkUseSecondaryEmailAddress.Visible And chkUseSecondaryEmailAddress.Checked Then
                txtEmailAddress.Text = _user.MailAddress2
            Else
                txtEmailAddress.Text = _user.MailAddress
            End If
        End If
    End Sub
End Class
