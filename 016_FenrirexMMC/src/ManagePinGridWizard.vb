' Runs a multi-page Windows Forms wizard that sets the pattern, two-factor and token delivery
' options for one or more directory accounts listed in AccountDirectPaths, saves each account, and
' can then print or email a letter built from an HTML template. cmdNext_Click and cmbBack_Click
' move _currentPage past any page whose _skipPageN flag is set, and pass the page number to
' ActivatePage. ActivatePage shows one panel and then calls DoPageWork, which sets up that page.
' On page 4, DrawMatrix builds a clickable grid; clicks append square numbers to _newPattern,
' cmdSet_Click checks the entry against policy and parks it in _newPatternTemp, and a matching
' second entry confirms it. Page 11 runs DoWork, on the UI thread when printing and otherwise on a
' background thread, and Next from there reaches page 12, which closes the form with OK.
Imports System.Threading
Imports System.ServiceProcess
Imports Fenrirex.Core

Public Class ManagePinGridWizard

#Region "Public Properties"
    ''' <summary>
    ''' Title for the form and for message boxes; Load replaces it with a default text when it is
    ''' null or empty.
    ''' </summary>
    Public Property ApplicationProductName() As String
    ''' <summary>
    ''' One entry per account to configure, and Load throws when the array is empty. With exactly
    ''' one entry, that account is loaded up front and its stored settings prefill the pages. With
    ''' more, manual pattern entry is disabled and each account is loaded inside DoWork.
    ''' </summary>
    Public Property AccountDirectPaths() As String()
#End Region

#Region "Private"
    ''' <summary>
    ''' Page shown now: 1 to 11 map to panels, while 12 only makes DoPageWork close the form.
    ''' </summary>
    Private _currentPage As Integer = 1
    ''' <summary>
    ''' Set only when page 12 is reached, so the Closing handler disposes the user and hides instead
    ''' of asking whether to cancel.
    ''' </summary>
    Private _flgFinishedWizard As Boolean
    ''' <summary>
    ''' Set when the single account fails to load in Load, which lets Closing close without a
    ''' confirmation prompt.
    ''' </summary>
    Private _flgCloseNow As Boolean
    ''' <summary>
    ''' Skip flags read by cmdNext_Click and cmbBack_Click. Pages 5 and 9 are marked skipped in
    ''' Load, and pages 4, 7 and 8 follow the choices made on pages 2, 6 and 3. The flags for pages
    ''' 2, 3, 6 and 10 are never set in this class.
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
    ''' Loaded in Load only when one account is given. With several accounts it stays Nothing until
    ''' DoWork replaces it with each account in turn, so handlers test it before use.
    ''' </summary>
    Private _user As Core.User
    ''' <summary>
    ''' Policy values read throughout: minimum pattern length, minimum grid size, quadrant colours,
    ''' complexity bits, SMTP settings and the real-time token lifespan.
    ''' </summary>
    Private _globalSettings As Core.GlobalSettings
    Private _selectedUsers As New ArrayList
    ''' <summary>
    ''' Grid squares created by DrawMatrix in row-major order, so index row * size + column
    ''' addresses a square the way DrawDefaultMatrixColours expects.
    ''' </summary>
    Private _panelArrayList As New ArrayList
    Private _newPattern As String = String.Empty
    ''' <summary>
    ''' First entry of a manually drawn pattern after Set; when it is non-empty, the grid is in
    ''' confirmation mode.
    ''' </summary>
    Private _newPatternTemp As String = String.Empty
    ''' <summary>
    ''' Shared by DoWork both to pre-send tokens and to send letter emails; Clear is called after
    ''' each email that is sent.
    ''' </summary>
    Private _message As Core.Message
    Private WithEvents _myPanel As Panel
#End Region

    ''' <summary>
    ''' Prepares the form before the first page is shown. _globalSettings must be read before a grid
    ''' size radio button is checked, because checking one fires rbt6x6_rbt8x8_CheckedChanged, which
    ''' calls DrawMatrix, and that reads the quadrant colours. For a single account, the stored
    ''' settings prefill every page. An account that is not yet provisioned gets defaults instead:
    ''' pattern enabled, 2FA on, and a required pattern change.
    ''' </summary>
    Private Sub frmWizard_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

        ' Set the texts
        If String.IsNullOrEmpty(ApplicationProductName) Then
            ApplicationProductName = "Fenrirex Wizard"
        End If
        Text = ApplicationProductName
        If AccountDirectPaths.Length = 0 Then
            Throw New ApplicationException("The AccountName property must be set before the form can be loaded.")
        End If

        ' Initialize the control sizes
        InitSizes()

        ' Set the skip pages
        _skipPage5 = True
        ' Pages 5 and 9 have no setup in DoPageWork and are always skipped, whether moving forward
        ' or back.
        _skipPage9 = True

        ' Get the Global Settings
        _globalSettings = Core.Singleton.Instance.GetGlobalSettings()

        ' A policy minimum of 8 rules out the 6x6 grid. Checking a size here draws that grid at
        ' once.
        If (_globalSettings.PinGridMatrixMinNumberOfSquares = 8) Then
            rbt6x6.Enabled = False
            rbt8x8.Enabled = True
            rbt8x8.Checked = True
        Else
            rbt6x6.Enabled = True
            rbt6x6.Checked = True
            rbt8x8.Enabled = True
        End If

        ' Load the users settings
        If (AccountDirectPaths.Length = 1) Then
            _user = New Core.User(AccountDirectPaths(0))
            ' LoadProtected may throw. The warning tells the administrator to repair the account,
            ' and _flgCloseNow lets Closing skip its prompt.
            Try
                _user.LoadProtected()
            Catch ex As Exception
                MmcMessageBox($"An error occurred while loading user account information from the directory. Run the User Account Management Wizard to repair the account.{vbNewLine}{vbNewLine}{ex.Message}", MessageBoxIcon.Warning, ApplicationProductName, Me)
                _flgCloseNow = True
                Me.Close()
            End Try
            ' The secondary address option is usable only when the account actually has a second
            ' address.
            chkUseSecondaryEmailAddress.Enabled = Not String.IsNullOrEmpty(_user.MailAddress2)
            chkUseSecondaryEmailAddress.Text = "Use Secondary Email Address"
            If (_user.PinGridProvisioned) Then
                chkPinGridEnabled.Checked = _user.PinGridEnabled
                chkPatternNeverExpires.Checked = _user.PinGridMIPNeverExpires
                chkUserMustChangePattern.Checked = _user.PinGridMIPMustChange
                chkEnable2FA.Checked = _user.PinGridEnable2FA
                chkRequire2FA.Checked = _user.PinGridRequire2FA
                chkEnableRemoteSeed.Checked = _user.EnableRemoteSeed
            Else
                chkPinGridEnabled.Checked = True
                chkPatternNeverExpires.Checked = False
                chkUserMustChangePattern.Checked = True
                chkEnable2FA.Checked = True
                chkRequire2FA.Checked = False
                chkEnableRemoteSeed.Checked = False
            End If
            ' A stored size of 8 wins. Otherwise a policy minimum of 8 forces 8x8, and every other
            ' case falls back to 6x6.
            If (_user.PinGridMatrixNumberOfSquares = 8) Then
                rbt8x8.Checked = True
            ElseIf (_globalSettings.PinGridMatrixMinNumberOfSquares = 8) Then
                rbt8x8.Checked = True
            Else
                rbt6x6.Checked = True
            End If
            ' The combo indexes mirror stored values. Delivery is stored as the index itself,
            ' while queue type is stored one higher, so stored 1 maps to index 0; DoWork adds the
            ' 1 back when saving.
            cmbDelivery.SelectedIndex = _user.PinGridDelivery
            cmbQueueType.SelectedIndex = _user.PinGridQueueType - 1
            ' Setting cmbQueueType above fires its SelectedIndexChanged handler, which resets the
            ' lifespan to 1 day or to the policy real-time value. Assigning the stored lifespan
            ' afterwards lets the account's own value win. NumericUpDown throws when a value falls
            ' outside its Minimum..Maximum range, and the fallback is then 1.
            Try
                nudTokenLifespan.Value = _user.PinGridTokenLifespan
            Catch ex As Exception
                nudTokenLifespan.Value = 1
            End Try
        Else
            ' With several accounts there are no stored values to show, so auto-generation is
            ' forced and manual entry stays disabled; DoWork then generates a separate pattern for
            ' each account.
            chkEnable2FA.Checked = True
            chkUserMustChangePattern.Checked = True
            rbtAutoGenerate.Checked = True
            rbtManualSpecified.Enabled = False
            chkComplexPatterngeneration.Enabled = True
        End If

        ' When no index was set, as with several accounts, the combo shows its first item.
        If String.IsNullOrEmpty(cmbDelivery.Text) Then
            cmbDelivery.Text = cmbDelivery.Items(0)
        End If
        If String.IsNullOrEmpty(cmbQueueType.Text) Then
            cmbQueueType.Text = cmbQueueType.Items(0)
        End If

        ' The pattern progress bar fills one step per clicked square. Its maximum is the policy
        ' minimum length until Set switches it to the length of the first entry.
        lblCurrentPatternLength.Text = "Current Pattern Length: " & Core.User.GetPinGridMIPLength(_newPattern).ToString()
        lblPatternInfo.Text = "Minimum Pattern Lengh: " & _globalSettings.PinGridMIPMinLength.ToString()
        pgbPatternProgress.Maximum = _globalSettings.PinGridMIPMinLength

        ' Show the option to use the Secondary Email address only when a custom attribute is configured.
        If String.IsNullOrEmpty(_globalSettings.ADEmailAddressCustomAttribute) Then
            ' Without a configured custom attribute, the secondary address checkbox is hidden and
            ' the email group shrinks from 100 to 81 pixels to close the gap.
            chkUseSecondaryEmailAddress.Visible = False
            grbEmail.Height = 81
        Else
            chkUseSecondaryEmailAddress.Visible = True
            grbEmail.Height = 100
        End If

        ' Created once and reused for every account and every email in DoWork.
        _message = New Message

        ' Activate the first page
        ActivatePage(_currentPage)

    End Sub

    ''' <summary>
    ''' There are three ways out. _flgCloseNow, set when loading the account failed, closes with no
    ''' prompt. A finished wizard disposes the user and hides. While page 11 still updates the
    ''' accounts, the close is cancelled. Otherwise the administrator must confirm, and answering No
    ''' cancels the close.
    ''' </summary>
    Private Sub frmWizard_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

        If Not _flgCloseNow Then
            If _flgFinishedWizard Then
                If _user IsNot Nothing Then
                    _user.Dispose()
                End If
                Me.Hide()
            ElseIf _currentPage = 11 AndAlso Not cmdNext.Enabled Then
                ' DoWork is still saving and mailing with the user object.
                e.Cancel = True
            Else
                If MmcMessageBox("Are you sure want to cancel the Wizard?", MessageBoxIcon.Question, MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button2, ApplicationProductName, Me) = DialogResult.Yes Then
                    If _user IsNot Nothing Then
                        _user.Dispose()
                    End If
                    ' Reports Cancel to the code that showed the form.
                    Me.DialogResult = DialogResult.Cancel
                Else
                    e.Cancel = True
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Hides every page panel, shows the requested one, and sets the header and buttons for it
    ''' before DoPageWork fills in text and state. The welcome page hides the header and Back, and
    ''' page 11 disables Back and Cancel while the update runs. A number outside 1 to 11, such as
    ''' 12, leaves all panels hidden, and only DoPageWork acts on it.
    ''' </summary>
    Private Sub ActivatePage(ByVal intPageNumber As Integer)

        ' Turn off all panels.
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

        ' Manage changes to the panels.
        Select Case intPageNumber
            Case 1
                panHeader.Visible = False
                cmdNext.Enabled = True
                cmdBack.Enabled = False
                cmdCancel.Enabled = True
                panPage1.Visible = True
                ' The bottom separator takes the welcome page colour here; DoPageWork restores the
                ' form colour for every other page.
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
    ''' Per-page setup, run every time a page is shown in either direction. Each branch therefore
    ''' recomputes its control state from the current selections. Pages 5 and 9 have no branch.
    ''' Several branches also update skip flags that cmdNext_Click reads on the next click.
    ''' </summary>
    Private Sub DoPageWork(ByVal intPageNumber As Integer)

        If intPageNumber <> 1 Then gpbLineBottom.BackColor = Me.BackColor
        Select Case intPageNumber
            Case 1
                lblWelcome.Text = "Welcome to the " & ApplicationProductName
                lblPage1Text.Text = "This Wizard will help you configure the PINgrid settings for an Fenrirex user account." & vbNewLine & vbNewLine & "Individual PINgrid user settings can also be accessed from the PINgrid user account properties tab."
                lblContinue.Text = "To continue, click Next."
                Me.TopMost = False
            Case 2
                lblHeaderHeading.Text = "PINgrid Pattern creation method"
                lblHeaderText.Text = "What size and method do you wish to use to create a new Pattern for the user?"
                lblPage2Text.Text = "A new Pattern can be automatically generated or the administrator can manually specify a Pattern for the user. A simple or complex Pattern can be created using either a 6x6 or 8x8 grid."
                ' Show the relevent user pages based on their input to this page
                If rbtAutoGenerate.Checked Then
                    _skipPage4 = True
                ElseIf rbtManualSpecified.Checked Then
                    _skipPage4 = False
                End If
            Case 3
                lblHeaderHeading.Text = "PINgrid user detail distribution method"
                lblHeaderText.Text = "What method do you wish to use to distribute the new PINgrid details to the user?"
                lblPage3Text.Text = "PINgrid Pattern and usage instructions can be sent to the user via email or physical letter if required."

                ' Page 3 starts with every delivery option disabled and re-enables each one only
                ' when it can work. Sending nothing is offered only for a manually entered
                ' pattern. Printing needs the Windows Spooler service to be running. Email needs
                ' the SMTP server, port and sender address all set.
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

                If IsServiceRunning("Spooler") Then
                    rbtPrintUserDetails.Enabled = True
                Else
                    lblPrintEmailStatus.Text = "Note: Printing cannot be used as the Print Spooler service is not running."
                End If
                If Not String.IsNullOrEmpty(_globalSettings.SMTPServer1) And Not String.IsNullOrEmpty(_globalSettings.SMTPPort1) And Not String.IsNullOrEmpty(_globalSettings.SMTPFromAddress) Then
                    grbEmail.Enabled = True
                    rbtEmailUserDetails.Enabled = True
                Else
                    ' A previous email choice that is no longer possible falls back to sending
                    ' nothing.
                    If rbtEmailUserDetails.Checked Then
                        rbtNoUserDetails.Checked = True
                    End If
                    lblPrintEmailStatus.Text = "Note: Email cannot be used as the SMTP server settings have not been configured."
                End If

                ' With one account, the address box is prefilled from the account, using the
                ' secondary address when that checkbox is shown and ticked. With several accounts,
                ' the box is cleared and disabled, and DoWork picks each account's own address.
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

                ' The default choice follows the priority email, then print, then none, taking the
                ' first one that is enabled. The block below repeats the CheckedChanged handler's
                ' logic to set cmdNext.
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
                    ' Email with a disabled address box (several accounts) may proceed. With one
                    ' account, Next needs a non-empty address that passes IsEmailAddressFormat.
                    grbEmail.Enabled = True
                    If rbtEmailUserDetails.Checked And txtEmailAddress.TextLength > 0 Then
                        If Core.User.IsEmailAddressFormat(txtEmailAddress.Text) Then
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

                ' If they not interested in User Detail comms skip the HTML template page
                If rbtNoUserDetails.Checked Then
                    _skipPage8 = True
                Else
                    _skipPage8 = False
                End If
            Case 4
                lblHeaderHeading.Text = "Create new PINgrid Pattern"
                lblHeaderText.Text = "Click the boxes in the blank grid to create a new Pattern."
                lblPage4Text.Text = "After entering the Pattern, click the Set button then enter the Pattern again to confirm." & vbNewLine & vbNewLine & "To start over click the Clear button."
                ' Next starts disabled, and Set is enabled only once the current entry reaches the
                ' policy minimum length.
                cmdNext.Enabled = False
                cmdSet.Enabled = False

                lblCurrentPatternLength.Text = "Current Pattern Length: " & Core.User.GetPinGridMIPLength(_newPattern).ToString()

                If (Core.User.GetPinGridMIPLength(_newPattern) < _globalSettings.PinGridMIPMinLength) Then
                    cmdSet.Enabled = False
                Else
                    cmdSet.Enabled = True
                End If

                ' This handles a return to page 4 after a confirmed pattern. Both entries match
                ' and meet the minimum, so Next is enabled and the method exits before DrawMatrix,
                ' which would wipe both entries. Any other state redraws a fresh grid.
                If _newPattern = _newPatternTemp And Core.User.GetPinGridMIPLength(_newPattern) >= _globalSettings.PinGridMIPMinLength Then
                    cmdNext.Enabled = True
                    cmdSet.Enabled = False
                    Exit Sub
                End If

                If rbt6x6.Checked Then
                    DrawMatrix(6)
                ElseIf rbt8x8.Checked Then
                    DrawMatrix(8)
                End If
            Case 6
                lblHeaderHeading.Text = "PINgrid user options"
                lblHeaderText.Text = "Configure the PINgrid settings for the user account."
                lblPage6Text.Text = "The following settings will be applied to the user account." & vbNewLine & "These settings can be changed later on via the user account properties."
                ' The pattern options need the pattern enabled. 2FA also needs the Mfa licence,
                ' and its dependent options follow whether 2FA is both available and ticked.
                chkPatternNeverExpires.Enabled = chkPinGridEnabled.Checked
                chkUserMustChangePattern.Enabled = chkPinGridEnabled.Checked
                chkEnable2FA.Enabled = chkPinGridEnabled.Checked And Singleton.Instance.GetLicenceManager.HasLicence(LicenceProducts.Mfa)
                If chkEnable2FA.Enabled = True Then
                    chkRequire2FA.Enabled = chkEnable2FA.Checked
                    chkEnableRemoteSeed.Enabled = chkEnable2FA.Checked
                Else
                    chkRequire2FA.Enabled = False
                    chkEnableRemoteSeed.Enabled = False
                End If
                ' Skip the PINgrid Delivery Settings when it's not needed.
                _skipPage7 = Not chkEnable2FA.Checked
            Case 7
                lblHeaderHeading.Text = "Multi-Factor Token Delivery Settings"
                lblHeaderText.Text = "Select the delivery type to be used for Multi-Factor tokens."
                lblPage7Text.Text = "A Multi-Factor token challenge can be delivered to a device via SMS or email or can be remotely generated via a soft token. SMS and email tokens can be sent instantly (Real-Time) or in advance (Pre-Send). Tokens sent in advance can be given a time to live before they expire."

                ' The delivery index may come from the stored account value rather than a user
                ' choice, so it is checked again here. SMS needs a mobile number and email needs a
                ' primary address on the loaded account; otherwise the choice resets to index 0.
                ' With several accounts _user is Nothing, and DoWork checks each account instead.
                Select Case cmbDelivery.SelectedIndex
                    Case Core.DeliveryMethods.SMS
                        If (_user IsNot Nothing AndAlso String.IsNullOrEmpty(_user.MobileNumber)) Then
                            MmcMessageBox("The current user account does not have a Cell / Mobile Phone number configured." & vbNewLine & "Add a Cell / Mobile Phone number or select an alternative delivery method.", MessageBoxIcon.Warning, Me)
                            cmbDelivery.SelectedIndex = 0
                        End If
                    Case Core.DeliveryMethods.Email
                        If (_user IsNot Nothing AndAlso String.IsNullOrEmpty(_user.MailAddress)) Then
                            MmcMessageBox("The current user account does not have an email address configured." & vbNewLine & "Add an email address or select an alternative delivery method.", MessageBoxIcon.Warning, Me)
                            cmbDelivery.SelectedIndex = 0
                        End If
                End Select

                ' Queue type applies only to a real delivery method. The lifespan also requires
                ' queue index 1, the setting measured in days.
                cmbQueueType.Enabled = cmbDelivery.SelectedIndex > 0
                nudTokenLifespan.Enabled = cmbQueueType.SelectedIndex = 1 And cmbDelivery.SelectedIndex > 0
            Case 8
                lblHeaderHeading.Text = "HTML Template"
                lblHeaderText.Text = "Select a HTML file to be used as a template."
                lblPage8Text.Text = "A PINgrid HTML template can be customised as needed to conform to corporate standards. This wizard will dynamically edit the comment placeholders in the template if they exist."
                If rbtPrintUserDetails.Checked Then
                    ' Replaces the generic text set just above with wording for print or for
                    ' email.
                    lblPage8Text.Text = "A letter will be printed for each user selected to be provisioned. The letter will be based upon the HTML template specified."
                Else
                    lblPage8Text.Text = "An email will be sent to each user selected to be provisioned. The email will be based upon the HTML template specified."
                End If
                ' With no template chosen yet, the program folder is searched for .html files. A
                ' single file is taken as is. Among several, the first path that contains PINGRID
                ' but not -SOURCE, compared in upper case, is taken. Setting the text fires
                ' txtHTMLTemplatePath_TextChanged, and the assignment after the search then sets
                ' Next from whether any path was found.
                If String.IsNullOrEmpty(txtHTMLTemplatePath.Text) Then
                    Try
                        Dim arrFiles As New List(Of String)
                        arrFiles.AddRange(IO.Directory.GetFiles(Common.GetProgramFolder, "*.html"))
                        If arrFiles.Count = 1 Then
                            SetControlText(txtHTMLTemplatePath, arrFiles(0))
                        ElseIf arrFiles.Count > 1 Then
                            For Each f As String In arrFiles
                                If f.ToUpper.Contains("PINGRID") And Not f.ToUpper.Contains("-SOURCE") Then
                                    SetControlText(txtHTMLTemplatePath, f)
                                    Exit For
                                End If
                            Next
                        End If
                        cmdNext.Enabled = Not String.IsNullOrEmpty(GetControlText(txtHTMLTemplatePath))
                    Catch ex As Exception
                        ' Any failure while reading the folder, including in GetProgramFolder
                        ' itself, blocks Next and shows an error.
                        cmdNext.Enabled = False
                        MmcMessageBox("Unable to locate the ProgramFolder location in the registry." & vbNewLine & "Please contact Fenrirex for support.", MessageBoxIcon.Error, ApplicationProductName, Me)
                    End Try
                Else
                    cmdNext.Enabled = True
                End If

            Case 10
                lblHeaderHeading.Text = "Apply the configuration?"
                lblHeaderText.Text = "Are you ready to apply the PINgrid user information to the directory?"
                lblPage10Text.Text = "The " & ApplicationProductName & " has gathered all the information required to update the PINgrid user information in the directory." & vbNewLine & vbNewLine & "Click Next to apply the configuration changes."
                cmdNext.Text = "&Next >"
            Case 11
                lblHeaderHeading.Text = "Directory update"
                lblHeaderText.Text = "The user account is being updated with the new PINgrid user information."
                lblPage11Text.Text = "Update Progress..."

                ' Next stays disabled until DoWork finishes and re-enables it; the Closing handler
                ' relies on that state to refuse closing on page 11.
                SetControlEnabled(cmdNext, False)
                SetControlText(cmdNext, "&Finish")

                ' Show the page setup dialog before printing.
                If GetRadioButtonChecked(rbtPrintUserDetails) Then
                    ' Printing first navigates the browser to a blank page and shows page setup
                    ' once for the whole run. It then calls DoWork directly on the UI thread, so
                    ' the form does not respond until every account is done.
                    webLetterBrowser.AllowNavigation = True
                    webLetterBrowser.Navigate("about:blank")
                    webLetterBrowser.Document.Write("")
                    webLetterBrowser.ShowPageSetupDialog()
                    DoWork()
                Else
                    ' Without printing, DoWork runs on a below-normal priority thread. Because
                    ' IsBackground is set, the thread does not keep the process alive once the
                    ' foreground threads end.
                    Dim workerThread As New Thread(AddressOf Me.DoWork) With {.Name = "DoWork", .IsBackground = True, .Priority = ThreadPriority.BelowNormal}
                    workerThread.Start()
                End If
            Case 12
                ' Reached by Next on page 11 after DoWork re-enabled it. Marking the wizard
                ' finished makes Closing dispose the user and hide without a prompt.
                _flgFinishedWizard = True
                Me.DialogResult = DialogResult.OK
                Me.Close()
        End Select

    End Sub

    ''' <summary>
    ''' Replaces the grid with numberOfSquares by numberOfSquares clickable panels and clears both
    ''' pattern entries, so changing size starts the pattern over. Squares are (202 - 0) \ n pixels
    ''' wide and are placed one pixel closer than their size, so neighbours share a border line. For
    ''' 6: size 33, step 32, positions 0, 32 up to 160, since the loop end 5 * 33 - 1 = 164 admits
    ''' six values. For 8: size 25, step 24, positions 0 to 168.
    ''' </summary>
    Private Sub DrawMatrix(ByVal numberOfSquares As Integer)

        ' Declare variables.
        Dim squareSize As Size
        Dim squareLocation As Point
        Dim intBorder As Integer = 0
        Dim intMainSize As Integer = 202
        Dim myColour As Color

        _newPattern = String.Empty
        _newPatternTemp = String.Empty

        panPatternMain.Visible = False

        ' Old squares are disposed before the list is cleared, which also removes them from
        ' panPatternMain.
        For Each item As Panel In _panelArrayList
            item.Dispose()
        Next

        _panelArrayList.Clear()

        ' Square size is (main size - border) divided by numberOfSquares
        squareSize.Width = (intMainSize - intBorder) \ numberOfSquares
        squareSize.Height = (intMainSize - intBorder) \ numberOfSquares

        ' Rows - even squares.
        For intX As Integer = 0 To (numberOfSquares - 1) * squareSize.Height - 1 Step squareSize.Height - 1
            ' Columns - even squares.
            For intY As Integer = 0 To (numberOfSquares - 1) * squareSize.Width - 1 Step squareSize.Width - 1
                ' Set the colours
                If intY < (((numberOfSquares - 1) * squareSize.Width) / 2) Then
                    ' The quadrant colour depends on the square's position relative to the
                    ' midpoint (n - 1) * size / 2. For 6x6 that midpoint is 82.5, so columns and
                    ' rows at 0, 32 and 64 fall in the first half. Q1 is top-left, Q2 top-right,
                    ' Q3 bottom-left and Q4 bottom-right. intBorder is 0, so the second half gets
                    ' no extra gap.
                    squareLocation.X = intY
                    If intX < (((numberOfSquares - 1) * squareSize.Height) / 2) Then
                        myColour = Color.FromArgb(_globalSettings.PinGridMatrixColourQ1)
                    Else
                        myColour = Color.FromArgb(_globalSettings.PinGridMatrixColourQ3)
                    End If
                Else
                    squareLocation.X = intY + intBorder
                    If intX < (((numberOfSquares - 1) * squareSize.Height) / 2) Then
                        myColour = Color.FromArgb(_globalSettings.PinGridMatrixColourQ2)
                    Else
                        myColour = Color.FromArgb(_globalSettings.PinGridMatrixColourQ4)
                    End If
                End If

                If (intX < ((numberOfSquares - 1) * squareSize.Height) / 2) Then
                    squareLocation.Y = intX
                Else
                    squareLocation.Y = intX + intBorder
                End If

                ' Squares are named Block1, Block2 and so on in creation order, row by row.
                ' myPanel_Clicked strips the prefix to get the number that goes into the pattern,
                ' so in a 6x6 grid the top-right square is 6 and the bottom-left is 31.
                _myPanel = New Panel
                _myPanel.Name = "Block" & (_panelArrayList.Count() + 1).ToString()
                _myPanel.Parent = panPatternMain
                _myPanel.Size = squareSize
                _myPanel.Location = squareLocation
                _myPanel.BorderStyle = BorderStyle.FixedSingle
                _myPanel.BackColor = myColour

                AddHandler _myPanel.Click, AddressOf myPanel_Clicked
                _panelArrayList.Add(_myPanel)
            Next
        Next
        ' The container is sized to (size - 1) * n + 1 to fit the overlapping squares: 32 * 6 + 1
        ' = 193 for 6x6 and 24 * 8 + 1 = 193 for 8x8.
        squareSize.Height = (((squareSize.Height - 1) * numberOfSquares) + intBorder + 1)
        squareSize.Width = (((squareSize.Width - 1) * numberOfSquares) + intBorder + 1)

        panPatternMain.Size = squareSize
        panPatternMain.Visible = True
    End Sub

    ''' <summary>
    ''' Applies the wizard's choices to every account in turn. It writes progress into rtbProgress
    ''' and steps the progress bar once per account, whatever the outcome. A failure to load or save
    ''' one account is logged, and the loop moves on to the next. A letter is produced only when the
    ''' account was saved and some way of delivering details was chosen. webLetterBrowser is used
    ''' only on the print path, which DoPageWork runs on the UI thread.
    ''' </summary>
    Private Sub DoWork()

        SetProgressBarMaximum(prbProgress, AccountDirectPaths.Length)

        Dim intSquareSize As Integer

        Dim htmlMessage As Messages.HtmlPinGridLetter = Nothing
        Dim strHTMLOutput As String
        Dim htmlTemplateFilename As String

        Dim usersDone As Boolean
        Dim patternSaved As Boolean

        For I As Integer = 0 To AccountDirectPaths.Length - 1
            usersDone = False
            patternSaved = False
            ' The single account was already loaded in Load, and its _user is reused. Otherwise
            ' each path is loaded fresh into _user, and a load failure leaves usersDone false, so
            ' that account is skipped.
            If (I = 0 AndAlso AccountDirectPaths.Length = 1) Then
                usersDone = True
            Else
                _user = New Core.User(AccountDirectPaths(I))
                Try
                    _user.LoadProtected()
                    usersDone = True
                Catch exUser As Exception
                    AddToProgress($"- An error occurred while loading user account information for {_user.AccountName}{_user.UPN} from the directory.{vbNewLine}{exUser.Message}", True)
                    EventLog.WriteEntry(EventLogs.FenrirexMMC, $"An error occurred while loading user account information for {_user.AccountName}{_user.UPN} from the directory.{vbNewLine}{exUser.Message}", EventLogEntryType.Error, 3702, _user.AccountSid)
                End Try
            End If

            If (usersDone) Then
                ' Save the PINgrid settings to the directory.
                Try
                    If _user.PinGridProvisioned Then
                        AddToProgress($"- Updating PINgrid information for the user account ""{_user.AccountName}""...", False)
                    Else
                        AddToProgress($"- Provisioning the user account ""{_user.AccountName}""...", False)
                    End If

                    ' The grid size is read from the radio buttons and stored on the account as
                    ' PinGridMatrixNumberOfSquares.
                    If GetRadioButtonChecked(rbt6x6) Then
                        intSquareSize = 6
                    ElseIf GetRadioButtonChecked(rbt8x8) Then
                        intSquareSize = 8
                    End If

                    If GetRadioButtonChecked(rbtAutoGenerate) Then
                        ' Auto-generation creates a new pattern for every account. Each block flag
                        ' is true when its bit is set in the policy complexity value. The complex
                        ' option passes the flags together with the policy limits; the simple
                        ' option calls the shorter overload with False. With manual entry,
                        ' _newPattern is the pattern confirmed on page 4.
                        Dim blockStraightLines As Boolean = (_globalSettings.PinGridMIPComplexity And PinGrid.MIPComplexity.ComplexityChecks.BlockSequentialStraightLines) = PinGrid.MIPComplexity.ComplexityChecks.BlockSequentialStraightLines
                        Dim blockSinglePlaneLines As Boolean = (_globalSettings.PinGridMIPComplexity And PinGrid.MIPComplexity.ComplexityChecks.SinglePlane) = PinGrid.MIPComplexity.ComplexityChecks.SinglePlane
                        Dim blockExcessAdjacencies As Boolean = (_globalSettings.PinGridMIPComplexity And PinGrid.MIPComplexity.ComplexityChecks.RestrictSequentialLinearAdjacencies) = PinGrid.MIPComplexity.ComplexityChecks.RestrictSequentialLinearAdjacencies
                        Dim blockRepeatSquares As Boolean = (_globalSettings.PinGridMIPComplexity And PinGrid.MIPComplexity.ComplexityChecks.RestrictCellUsageInstances) = PinGrid.MIPComplexity.ComplexityChecks.RestrictCellUsageInstances
                        Dim requireDistributedQuadrants As Boolean = (_globalSettings.PinGridMIPComplexity And PinGrid.MIPComplexity.ComplexityChecks.RestrictQuadrantUsage) = PinGrid.MIPComplexity.ComplexityChecks.RestrictQuadrantUsage
                        If GetCheckBoxChecked(chkComplexPatterngeneration) Then
                            _newPattern = PinGrid.Engine.GenerateRandomMIP(intSquareSize, _globalSettings.PinGridMIPMinLength, blockStraightLines, blockSinglePlaneLines, blockExcessAdjacencies, blockRepeatSquares, requireDistributedQuadrants, _globalSettings.PinGridMIPMaxCellUsageInstances, _globalSettings.PinGridMIPMaxAdjacencies, _globalSettings.PinGridMIPMinNumberOfQuadrants, New Logfile())
                        Else
                            _newPattern = PinGrid.Engine.GenerateRandomMIP(intSquareSize, _globalSettings.PinGridMIPMinLength, False, New Logfile())
                        End If
                    End If

                    _user.PinGridMatrixNumberOfSquares = intSquareSize

                    _user.PinGridEnable2FA = GetCheckBoxChecked(chkEnable2FA)
                    _user.PinGridRequire2FA = GetCheckBoxChecked(chkRequire2FA)
                    _user.EnableRemoteSeed = GetCheckBoxChecked(chkEnableRemoteSeed)
                    _user.PinGridMIPNeverExpires = GetCheckBoxChecked(chkPatternNeverExpires)
                    ' Steps on the account run in this order: 2FA flags, a new user seed, enable
                    ' or disable, the pattern via SetPinGridMIP, the must-change flag and
                    ' delivery, and finally Save. patternSaved becomes true only after Save
                    ' returns without an exception.
                    _user.GenerateUserSeed(False)
                    If (GetCheckBoxChecked(chkPinGridEnabled)) Then
                        _user.EnablePinGrid(False)
                    Else
                        _user.DisablePinGrid(False)
                    End If

                    _user.SetPinGridMIP(_newPattern, True)
                    _user.PinGridMIPMustChange = GetCheckBoxChecked(chkUserMustChangePattern)
                    ' Delivery index 0 means none, 1 needs a mobile number, and 2 needs an email
                    ' address, either primary or secondary. Missing contact data falls back to
                    ' none, with queue type none and lifespan 1, plus a warning in the progress
                    ' box. The saved queue type is the combo index plus one, matching how Load
                    ' maps it back.
                    Select Case GetComboBoxSelectedIndex(cmbDelivery)
                        Case 0
                            _user.PinGridDelivery = DeliveryMethods.None
                            _user.PinGridQueueType = QueueOptions.None
                            _user.PinGridTokenLifespan = 1
                        Case 1
                            If (String.IsNullOrEmpty(_user.MobileNumber)) Then
                                AddToProgress($"- Warning: The user account ""{_user.AccountName}"" does not have a Cell / Mobile Phone number configured. Delivery type could not be set.", True)
                                _user.PinGridDelivery = DeliveryMethods.None
                                _user.PinGridQueueType = QueueOptions.None
                                _user.PinGridTokenLifespan = 1
                            Else
                                _user.PinGridDelivery = GetComboBoxSelectedIndex(cmbDelivery)
                                _user.PinGridQueueType = GetComboBoxSelectedIndex(cmbQueueType) + 1
                                _user.PinGridTokenLifespan = GetControlValue(nudTokenLifespan)
                            End If
                        Case 2
                            If (String.IsNullOrEmpty(_user.MailAddress) AndAlso String.IsNullOrEmpty(_user.MailAddress2)) Then
                                AddToProgress($"- Warning: The user account ""{_user.AccountName}"" does not have an email address configured. Delivery type could not be set.", True)
                                _user.PinGridDelivery = DeliveryMethods.None
                                _user.PinGridQueueType = QueueOptions.None
                                _user.PinGridTokenLifespan = 1
                            Else
                                _user.PinGridDelivery = GetComboBoxSelectedIndex(cmbDelivery)
                                _user.PinGridQueueType = GetComboBoxSelectedIndex(cmbQueueType) + 1
                                _user.PinGridTokenLifespan = GetControlValue(nudTokenLifespan)
                            End If
                    End Select
                    ' Pre-send queues a token before saving. If SendToken throws, control jumps to
                    ' the catch, so the account is not saved.
                    If (_user.PinGridQueueType = QueueOptions.PreSend) Then
                        _message.SendToken(_user, 1)
                    End If

                    _user.Save(False)
                    patternSaved = True
                    AddToProgress("  Done.")
                Catch ex As Exception
                    ' The progress line was started without a line break, so the error text
                    ' completes it.
                    AddToProgress(" " & ex.Message)
                    EventLog.WriteEntry(EventLogs.FenrirexMMC, $"Unable to update PINgrid information for the user account ""{_user.AccountName}"". {ex.Message}", EventLogEntryType.Warning, 2700, _user.AccountSid)
                End Try

                If Not GetRadioButtonChecked(rbtNoUserDetails) And patternSaved Then

                    ' Produce the PINgrid HTML letters.
                    htmlTemplateFilename = GetControlText(txtHTMLTemplatePath)

                    ' Process the email address(es) from the form.
                    Dim emailAddresses() As String = Nothing
                    ' With a single account, the addresses come from the text box, which the
                    ' administrator may have edited, split on semicolons. An empty box becomes one
                    ' empty entry. An invalid text is reported and also becomes one empty entry.
                    If AccountDirectPaths.Length = 1 Then
                        Try
                            If (Core.User.IsEmailAddressFormat(GetControlText(txtEmailAddress))) Then
                                emailAddresses = GetControlText(txtEmailAddress).Split(";"c)
                            ElseIf String.IsNullOrEmpty(GetControlText(txtEmailAddress)) Then
                                emailAddresses = {""}
                            Else
                                Throw New ApplicationException("Invalid email address format")
                            End If
                        Catch fex As Exception
                            AddToProgress($"  Error: Unable to process email address ({GetControlText(txtEmailAddress)}).", True)
                            emailAddresses = {""}
                        End Try
                    Else
                        ' Get the secondary email address if it exists.
                        Try
                            ' If the secondary email address is wanted and it's a valid email address format.
                            If (GetCheckBoxChecked(chkUseSecondaryEmailAddress)) Then
                                If (Core.User.IsEmailAddressFormat(_user.MailAddress2)) Then
                                    emailAddresses = _user.MailAddress2.Split(";"c)
                                End If
                            End If
                            ' If the secondary address is not wanted or can not be used use the primary address.
                            If (emailAddresses Is Nothing) Then
                                ' If the primary email address is a valid email address (or contains a list of them)
                                If (Core.User.IsEmailAddressFormat(_user.MailAddress)) Then
                                    ' Set that as the email address fodder.
                                    emailAddresses = _user.MailAddress.Split(";"c)
                                ElseIf String.IsNullOrEmpty(_user.MailAddress) Then
                                    ' An empty primary address still yields one empty entry, so
                                    ' the loop below runs once.
                                    emailAddresses = {""}
                                Else
                                    Throw New ApplicationException("Invalid email address format")
                                End If
                            End If
                        Catch fex As Exception
                            AddToProgress($"  Error: Unable to process email address ({_user.MailAddress}).", True)
                            emailAddresses = {""}
                        End Try
                    End If

                    ' One letter is produced per address: a list such as "a@x; b@x" yields two
                    ' entries, trimmed to "a@x" and "b@x". A single empty entry still renders one
                    ' letter, which the print path prints. The email path sends only when the
                    ' entry passes IsEmailAddressFormat.
                    For Each emailAddress As String In emailAddresses
                        emailAddress = emailAddress.Trim
                        Try
                            ' The letter is built from the account as just saved, including its
                            ' remote seed, and from the chosen template file. A render failure
                            ' leaves the output empty, and that address is skipped.
                            htmlMessage = New Messages.HtmlPinGridLetter
                            htmlMessage.MatrixSize = _user.PinGridMatrixNumberOfSquares
                            htmlMessage.MIP = _newPattern
                            htmlMessage.SSPURL = _globalSettings.SspUrl
                            htmlMessage.AccountName = _user.AccountName
                            htmlMessage.FirstName = _user.FirstName
                            htmlMessage.LastName = _user.LastName
                            htmlMessage.DeliveryMethod = _user.PinGridDelivery
                            htmlMessage.MobileNumber = _user.MobileNumber
                            htmlMessage.EnableRemoteSeed = _user.EnableRemoteSeed
                            htmlMessage.RemoteSeed = _user.GetUserRemoteSeed()
                            htmlMessage.EmailAddressTo = emailAddress
                            htmlMessage.HtmlTemplateFileName = htmlTemplateFilename
                            strHTMLOutput = htmlMessage.RenderHtmlFromTemplate()
                        Catch exPGLetter As Exception
                            AddToProgress($"- Unable to generate letter for user account ""{_user.AccountName}"". {exPGLetter.Message}", True)
                            EventLog.WriteEntry(EventLogs.FenrirexMMC, $"Unable to generate letter for user account ""{_user.AccountName}"". {exPGLetter.Message}", EventLogEntryType.Warning, 2701, _user.AccountSid)
                            strHTMLOutput = String.Empty
                        End Try

                        ' Empty output means rendering failed or produced nothing, and neither
                        ' print nor email is attempted for that address.
                        If strHTMLOutput.Length > 0 Then
                            ' Print the PINgrid HTML letter
                            If GetRadioButtonChecked(rbtPrintUserDetails) Then
                                AddToProgress($"- Creating print job for ""{_user.AccountName}""...", False)
                                Try
                                    ' Each letter replaces the browser document and is printed
                                    ' after the page setup dialog shown before DoWork started.
                                    webLetterBrowser.Document.OpenNew(True)
                                    webLetterBrowser.Document.Write(strHTMLOutput)
                                    webLetterBrowser.Print()
                                    AddToProgress("  Done.")
                                Catch exPrint As Exception
                                    AddToProgress($" {exPrint.Message}")
                                    EventLog.WriteEntry(EventLogs.FenrirexMMC, $"Unable to create print job for user account ""{_user.AccountName}"". {exPrint.Message}", EventLogEntryType.Warning, 2702, _user.AccountSid)
                                End Try
                            Else
                                ' Email the PINgrid HTML letter
                                If GetRadioButtonChecked(rbtEmailUserDetails) And Core.User.IsEmailAddressFormat(emailAddress) Then
                                    Try
                                        AddToProgress($"- Sending email to ""{emailAddress}""...", False)
                                        ' _message is shared across accounts and cleared after
                                        ' each successful send. Its subject comes from the
                                        ' rendered letter.
                                        _message.SendTo = emailAddress
                                        _message.DeliveryMethod = DeliveryMethods.Email
                                        If htmlMessage IsNot Nothing Then
                                            _message.Subject = htmlMessage.EmailSubject
                                        End If
                                        _message.Body = strHTMLOutput
                                        _message.SendMessage()
                                        _message.Clear()
                                        AddToProgress("  Sent.")
                                    Catch exEmail As Exception
                                        AddToProgress($" {exEmail.Message}")
                                        EventLog.WriteEntry(EventLogs.FenrirexMMC, $"Unable to send email for ""{_user.AccountName}"" to ""{_user.MailAddress}"". {exEmail.Message}", EventLogEntryType.Warning, 2703, _user.AccountSid)
                                    End Try
                                Else
                                    ' Email was chosen but the entry is not a valid address, for
                                    ' instance the single empty entry used when no address was
                                    ' found.
                                    AddToProgress($"- Unable to send email for user account ""{_user.AccountName}"". No email address was found.", True)
                                    EventLog.WriteEntry(EventLogs.FenrirexMMC, $"Unable to update user account ""{_user.AccountName}"". No email address was found.", EventLogEntryType.Warning, 2704, _user.AccountSid)
                                End If
                            End If
                        End If
                    Next
                End If
            End If

            DoProgressBarPerformStep(prbProgress)

        Next

        ' After the last account, the whole progress text goes to the event log in pieces of at
        ' most 16000 characters, and Next is enabled so the administrator can finish.
        WriteProgressToEventLog(GetControlText(rtbProgress), 16000)

        AddToProgress("", True)
        AddToProgress($"The {ApplicationProductName} is complete.", True)
        SetControlEnabled(cmdNext, True)
    End Sub

    ''' <summary>
    ''' Appends text to rtbProgress, adding a line break unless NewLine is False. A later call such
    ''' as "  Done." can then finish the same line.
    ''' </summary>
    Friend Sub AddToProgress(UpdateText As String, Optional NewLine As Boolean = True)
        If NewLine Then
            UpdateText = UpdateText & vbNewLine
        End If
        SetAppendText(rtbProgress, UpdateText)
    End Sub

    ''' <summary>
    ''' Splits textBlock at line feeds into event log entries no longer than maxLength. Each pass
    ''' cuts at the last line feed at or before index maxLength and drops that line feed. For a
    ''' 40000-character text with its last such line feed at 15990, the first entry holds 15990
    ''' characters and the rest continues from 15991. Whatever remains at or under the limit becomes
    ''' the final entry.
    ''' </summary>
    Private Sub WriteProgressToEventLog(textBlock As String, maxLength As Integer)

        While textBlock.Length > maxLength
            Dim lastNewLine As Integer = textBlock.LastIndexOf(vbLf, maxLength)
            Dim textChunk As String = textBlock.Substring(0, lastNewLine)
            textBlock = textBlock.Substring(lastNewLine + 1)
            EventLog.WriteEntry(EventLogs.FenrirexMMC, $"Fenrirex PINgrid User Management Wizard log:{vbNewLine}{textChunk}", EventLogEntryType.Information, 1704)
        End While
        If textBlock.Length > 0 Then
            EventLog.WriteEntry(EventLogs.FenrirexMMC, $"Fenrirex PINgrid User Management Wizard log:{vbNewLine}{textBlock}", EventLogEntryType.Information, 1704)
        End If
    End Sub

    ''' <summary>
    ''' Advances one page, then skips forward over flagged pages. The tests run in ascending order,
    ''' so consecutive skips cascade: from page 3 with _skipPage4 set, 4 becomes 5, and because 5 is
    ''' always skipped it becomes 6. On page 11 the step reaches 12, which closes the form.
    ''' </summary>
    Private Sub cmdNext_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdNext.Click
        _currentPage += 1
        If _currentPage = 2 And _skipPage2 Then
            _currentPage += 1
        End If
        If _currentPage = 3 And _skipPage3 Then
            _currentPage += 1
        End If
        If _currentPage = 4 And _skipPage4 Then
            _currentPage += 1
        End If
        If _currentPage = 5 And _skipPage5 Then
            _currentPage += 1
        End If
        If _currentPage = 6 And _skipPage6 Then
            _currentPage += 1
        End If
        If _currentPage = 7 And _skipPage7 Then
            _currentPage += 1
        End If
        If _currentPage = 8 And _skipPage8 Then
            _currentPage += 1
        End If
        If _currentPage = 9 And _skipPage9 Then
            _currentPage += 1
        End If
        If _currentPage = 10 And _skipPage10 Then
            _currentPage += 1
        End If
        ActivatePage(_currentPage)
    End Sub

    ''' <summary>
    ''' Mirrors cmdNext_Click with the tests in descending order: from page 6 with _skipPage4 set, 5
    ''' is skipped to 4 and then 4 to 3. Page 1 is never skipped, and Back is disabled there.
    ''' </summary>
    Private Sub cmbBack_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdBack.Click
        _currentPage -= 1
        If _currentPage = 10 And _skipPage10 Then
            _currentPage -= 1
        End If
        If _currentPage = 9 And _skipPage9 Then
            _currentPage -= 1
        End If
        If _currentPage = 8 And _skipPage8 Then
            _currentPage -= 1
        End If
        If _currentPage = 7 And _skipPage7 Then
            _currentPage -= 1
        End If
        If _currentPage = 6 And _skipPage6 Then
            _currentPage -= 1
        End If
        If _currentPage = 5 And _skipPage5 Then
            _currentPage -= 1
        End If
        If _currentPage = 4 And _skipPage4 Then
            _currentPage -= 1
        End If
        If _currentPage = 3 And _skipPage3 Then
            _currentPage -= 1
        End If
        If _currentPage = 2 And _skipPage2 Then
            _currentPage -= 1
        End If
        ActivatePage(_currentPage)
    End Sub

    ''' <summary>
    ''' Sets a fixed pixel layout. The client area is 500 by 360, with the 61-pixel header at the
    ''' top. The welcome page fills 313 pixels with its 164-pixel picture on the left, and pages 2
    ''' to 11 share one frame from y 60 to 313 under the header. Separator lines sit at y 56 and
    ''' 311, and the buttons at y 328; Back and Next touch (255 + 75 = 330), and Cancel sits 10
    ''' pixels further right.
    ''' </summary>
    Private Sub InitSizes()

        ' Central variables.
        Dim defaultLocation As New Point
        Dim defaultSize As New Size

        ' Form
        defaultSize.Width = 500
        defaultSize.Height = 360
        Me.ClientSize = defaultSize

        ' Panels
        defaultLocation.X = 0
        defaultLocation.Y = 0
        defaultSize.Width = 500
        defaultSize.Height = 61
        panHeader.Size = defaultSize
        panHeader.Location = defaultLocation

        defaultLocation.X = 0
        defaultLocation.Y = 0
        defaultSize.Width = 500
        defaultSize.Height = 313
        panPage1.Size = defaultSize
        panPage1.Location = defaultLocation

        defaultLocation.X = 0
        defaultLocation.Y = 60
        defaultSize.Width = 500
        defaultSize.Height = 253
        panPage2.Size = defaultSize
        panPage2.Location = defaultLocation
        panPage3.Size = defaultSize
        panPage3.Location = defaultLocation
        panPage4.Size = defaultSize
        panPage4.Location = defaultLocation
        panPage5.Size = defaultSize
        panPage5.Location = defaultLocation
        panPage6.Size = defaultSize
        panPage6.Location = defaultLocation
        panPage8.Size = defaultSize
        panPage8.Location = defaultLocation
        panPage7.Size = defaultSize
        panPage7.Location = defaultLocation
        panPage9.Size = defaultSize
        panPage9.Location = defaultLocation
        panPage10.Size = defaultSize
        panPage10.Location = defaultLocation
        panPage11.Size = defaultSize
        panPage11.Location = defaultLocation

        ' Pictures
        defaultLocation.X = 0
        defaultLocation.Y = 0
        defaultSize.Width = 164
        defaultSize.Height = 313
        picPage1.Size = defaultSize
        picPage1.Location = defaultLocation

        ' GroupBoxes
        defaultSize.Width = Me.Width
        defaultSize.Height = 4
        defaultLocation.X = 0
        defaultLocation.Y = 56
        gpbLineTop.Size = defaultSize
        gpbLineTop.Location = defaultLocation
        defaultLocation.X = 0
        defaultLocation.Y = 311
        gpbLineBottom.Size = defaultSize
        gpbLineBottom.Location = defaultLocation

        ' Command buttons
        defaultSize.Width = 75
        defaultSize.Height = 23
        cmdBack.Size = defaultSize
        cmdNext.Size = defaultSize
        cmdCancel.Size = defaultSize
        defaultLocation.X = 255
        defaultLocation.Y = 328
        cmdBack.Location = defaultLocation
        defaultLocation.X = 330
        cmdNext.Location = defaultLocation
        defaultLocation.X = 415
        cmdCancel.Location = defaultLocation

        Me.CenterToScreen()

    End Sub

    ''' <summary>
    ''' Each click lightens the square's colour, appends its number to _newPattern and steps the
    ''' progress bar. Before Set, reaching the minimum length enables Set. After Set, the entry is
    ''' compared with the first only once both have the same length. A match colours the grid green,
    ''' disables it and enables Next. A mismatch colours it red, reports the error and clears both
    ''' entries. Focus then moves to Set, Next or Clear, whichever is usable.
    ''' </summary>
    Private Sub myPanel_Clicked(ByVal sender As Panel, ByVal e As EventArgs)
        ' Click handler shared by all squares of the grid.
        sender.BackColor = ControlPaint.LightLight(sender.BackColor)

        If String.IsNullOrEmpty(_newPattern) Then
            _newPattern = Replace(sender.Name, "Block", "")
        Else
            _newPattern += "," + Replace(sender.Name, "Block", "")
        End If

        DoProgressBarPerformStep(pgbPatternProgress)

        ' User needs to enter the pattern twice.
        cmdNext.Enabled = False
        cmdSet.Enabled = False
        lblCurrentPatternLength.Text = "Current Pattern Length: " & Core.User.GetPinGridMIPLength(_newPattern).ToString()


        If String.IsNullOrEmpty(_newPatternTemp) Then
            If Core.User.GetPinGridMIPLength(_newPattern) >= _globalSettings.PinGridMIPMinLength Then
                cmdSet.Enabled = True
            End If
        Else
            If Core.User.GetPinGridMIPLength(_newPattern) = Core.User.GetPinGridMIPLength(_newPatternTemp) Then
                If _newPattern = _newPatternTemp Then
                    lblPatternInfo.Text = "The new Pattern has been confirmed successfully."

                    For Each item As Panel In _panelArrayList
                        item.Enabled = False
                        item.BackColor = Color.Green
                    Next

                    cmdNext.Enabled = True
                Else

                    For Each item As Panel In _panelArrayList
                        item.Enabled = False
                        item.BackColor = Color.Red
                    Next

                    MmcMessageBox("The confirmation Pattern did not match the first Pattern." & vbNewLine & "Click OK to try again.", MessageBoxIcon.Exclamation, "Pattern confirmation error", Me)

                    ' Clearing also empties _newPatternTemp, so after a mismatch the pattern must
                    ' be drawn and set again from the start.
                    cmdClear_Click(sender, e)

                End If
            Else
                lblPatternInfo.Text = "Confirming the new Pattern..."
            End If
        End If

        If cmdSet.Enabled Then
            cmdSet.Focus()
        ElseIf cmdNext.Enabled Then
            cmdNext.Focus()
        Else
            cmdClear.Focus()
        End If
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Close()
    End Sub

    Private Sub rtbProgress_TextChanged(sender As Object, e As EventArgs) Handles rtbProgress.TextChanged
        ' Keeps the newest progress text in view by moving the caret to the end on every change.
        Me.rtbProgress.SelectionStart = Me.rtbProgress.TextLength
        Me.rtbProgress.ScrollToCaret()
    End Sub

    Private Sub txtEmailAddress_TextChanged(sender As Object, e As EventArgs) Handles txtEmailAddress.TextChanged
        ' Revalidates the address as it is typed, but only while email is chosen and the box holds
        ' text.
        If rbtEmailUserDetails.Checked And txtEmailAddress.TextLength > 0 Then
            If Core.User.IsEmailAddressFormat(txtEmailAddress.Text) Then
                cmdNext.Enabled = True
            Else
                cmdNext.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shared by the three delivery buttons. It sets cmdNext the same way page 3 does on entry and
    ''' keeps _skipPage8 in step with the choice.
    ''' </summary>
    Private Sub rbtPrintUserDetails_rbtEmailUserDetails_NoUserDetails_CheckedChanged(sender As Object, e As EventArgs) Handles rbtPrintUserDetails.CheckedChanged, rbtEmailUserDetails.CheckedChanged, rbtNoUserDetails.CheckedChanged
        ' Enabled or Disable the Email Details section based on which communication is selected (Email / Print / No User Details)
        If rbtNoUserDetails.Checked Or rbtPrintUserDetails.Checked Then
            grbEmail.Enabled = False
            cmdNext.Enabled = True
        Else
            grbEmail.Enabled = True
            If rbtEmailUserDetails.Checked And Not String.IsNullOrEmpty(txtEmailAddress.Text) Then
                If Core.User.IsEmailAddressFormat(txtEmailAddress.Text) Then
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

        ' If they not interested in User Detail comms skip the HTML template page
        If rbtNoUserDetails.Checked Then
            _skipPage8 = True
        Else
            _skipPage8 = False
        End If
    End Sub

    Private Sub rbtManualSpecified_rbtAutoGenerate_CheckedChanged(sender As Object, e As EventArgs) Handles rbtManualSpecified.CheckedChanged, rbtAutoGenerate.CheckedChanged
        ' Skip the Pattern entry page if autogenerating is required.
        If rbtAutoGenerate.Checked Then
            chkComplexPatterngeneration.Enabled = True
            _skipPage4 = True
        ElseIf rbtManualSpecified.Checked Then
            chkComplexPatterngeneration.Enabled = False
            _skipPage4 = False
        End If
    End Sub

    ''' <summary>
    ''' Resets the colours and enables every existing square without recreating any. The grid size
    ''' is recovered from the square count, so 64 squares give 8. Rows are intX and columns intY,
    ''' split at the midpoint (size - 1) / 2, so for 8x8 indexes 0 to 3 fall in the first half; this
    ''' matches the quadrants DrawMatrix assigns.
    ''' </summary>
    Private Sub DrawDefaultMatrixColours()
        Dim PinGridSize As Integer
        Dim myColour As Color

        PinGridSize = CInt(Math.Sqrt(_panelArrayList.Count))

        For intX As Integer = 0 To PinGridSize - 1 Step 1
            For intY As Integer = 0 To PinGridSize - 1 Step 1

                'Sets the background colours.
                If intY < ((PinGridSize - 1) / 2) Then
                    If intX < ((PinGridSize - 1) / 2) Then
                        myColour = Color.FromArgb(_globalSettings.PinGridMatrixColourQ1)
                    Else
                        myColour = Color.FromArgb(_globalSettings.PinGridMatrixColourQ3)
                    End If
                Else
                    If intX < ((PinGridSize - 1) / 2) Then
                        myColour = Color.FromArgb(_globalSettings.PinGridMatrixColourQ2)
                    Else
                        myColour = Color.FromArgb(_globalSettings.PinGridMatrixColourQ4)
                    End If
                End If

                ' Index intX * size + intY follows the row-major order in which DrawMatrix added
                ' the squares.
                _panelArrayList(intX * PinGridSize + intY).BackColor = myColour
                _panelArrayList(intX * PinGridSize + intY).Enabled = True
            Next
        Next
    End Sub

    Private Sub cmdClear_Click(sender As Object, e As EventArgs) Handles cmdClear.Click
        ClearPattern()
    End Sub

    ''' <summary>
    ''' Restores the grid and empties both entries, returning to first-entry mode with the progress
    ''' bar sized to the policy minimum. It is called after a failed policy check in cmdSet_Click
    ''' and, through cmdClear_Click, after a confirmation mismatch.
    ''' </summary>
    Private Sub ClearPattern()

        DrawDefaultMatrixColours()

        _newPattern = String.Empty
        _newPatternTemp = String.Empty

        lblCurrentPatternLength.Text = "Current Pattern Length: " & Core.User.GetPinGridMIPLength(_newPattern).ToString()

        lblPatternInfo.Text = "Minimum Pattern Lengh: " & _globalSettings.PinGridMIPMinLength.ToString()

        pgbPatternProgress.Value = 0
        pgbPatternProgress.Maximum = _globalSettings.PinGridMIPMinLength

        cmdNext.Enabled = False
        cmdSet.Enabled = False

        cmdSet.Focus()

    End Sub

    ''' <summary>
    ''' Checks the first entry against policy before it is kept for confirmation. Check n runs when
    ''' bit n - 1 of PinGridMIPComplexity is set: bits 1, 2, 4, 8 and 16 select straight lines,
    ''' single plane, adjacencies, cell reuse and quadrant count. With a complexity value of 5 (1 +
    ''' 4), only the straight-line and adjacency checks run. Every failing check shows its own
    ''' message before the pattern is cleared.
    ''' </summary>
    Private Sub cmdSet_Click(sender As Object, e As EventArgs) Handles cmdSet.Click

        Dim additionalTestFailure As Boolean
        Dim squareSizeSelector As Integer
        Dim patternComplexityCheck As Integer = 1

        If rbt6x6.Checked Then
            squareSizeSelector = 6
        ElseIf rbt8x8.Checked Then
            squareSizeSelector = 8
        End If

        For n As Integer = 1 To 5
            If ((_globalSettings.PinGridMIPComplexity And patternComplexityCheck) = patternComplexityCheck) Then
                Select Case n
                    Case 1
                        Dim msg As New Logfile()
                        If (PinGrid.Engine.CheckPatternComplexity(_newPattern, squareSizeSelector, PinGrid.MIPComplexity.ComplexityChecks.BlockSequentialStraightLines, msg) = False) Then
                            MmcMessageBox("The Pattern policy does not allow the use of sequential straight lines." & vbNewLine & "Please enter a new pattern.", MessageBoxIcon.Exclamation, "Invalid PINgrid Pattern", Me)
                            additionalTestFailure = True
                        End If
                    Case 2
                        Dim msg As New Logfile()
                        If (PinGrid.Engine.CheckPatternComplexity(_newPattern, squareSizeSelector, PinGrid.MIPComplexity.ComplexityChecks.SinglePlane, msg) = False) Then
                            MmcMessageBox("The Pattern policy does not allow the use of a single plane." & vbNewLine & "Please enter a new pattern.", MessageBoxIcon.Exclamation, "Invalid PINgrid Pattern", Me)
                            additionalTestFailure = True
                        End If
                    Case 3
                        Dim msg As New Logfile()
                        If (PinGrid.Engine.CheckPatternComplexity(_newPattern, squareSizeSelector, PinGrid.MIPComplexity.ComplexityChecks.RestrictSequentialLinearAdjacencies, _globalSettings.PinGridMIPMaxAdjacencies, msg) = False) Then
                            MmcMessageBox("The Pattern policy does not allow the use of more than " & _globalSettings.PinGridMIPMaxAdjacencies & " touching squares in a row." & vbNewLine & "Please enter a new pattern.", MessageBoxIcon.Exclamation, "Invalid PINgrid Pattern", Me)
                            additionalTestFailure = True
                        End If
                    Case 4
                        Dim msg As New Logfile()
                        If (PinGrid.Engine.CheckPatternComplexity(_newPattern, squareSizeSelector, PinGrid.MIPComplexity.ComplexityChecks.RestrictCellUsageInstances, _globalSettings.PinGridMIPMaxCellUsageInstances, msg) = False) Then
                            MmcMessageBox("The Pattern policy does not allow the use of the same square more than " & _globalSettings.PinGridMIPMaxCellUsageInstances & " times." & vbNewLine & "Please enter a new pattern.", MessageBoxIcon.Exclamation, "Invalid PINgrid Pattern", Me)
                            additionalTestFailure = True
                        End If
                    Case 5
                        Dim msg As New Logfile()
                        If (PinGrid.Engine.CheckPatternComplexity(_newPattern, squareSizeSelector, PinGrid.MIPComplexity.ComplexityChecks.RestrictQuadrantUsage, _globalSettings.PinGridMIPMinNumberOfQuadrants, msg) = False) Then
                            MmcMessageBox("The Pattern policy does not allow the use of less than " & _globalSettings.PinGridMIPMinNumberOfQuadrants & " quardants." & vbNewLine & "Please enter a new pattern.", MessageBoxIcon.Exclamation, "Invalid PINgrid Pattern", Me)
                            additionalTestFailure = True
                        End If
                End Select
            End If
            ' Doubling steps the mask through 1, 2, 4, 8 and 16 in step with n.
            patternComplexityCheck *= 2
        Next

        If additionalTestFailure Then
            ClearPattern()
            Exit Sub
        End If

        ' On success the grid is repainted, the entry moves to _newPatternTemp and _newPattern is
        ' emptied, which puts myPanel_Clicked into confirmation mode. The progress bar now counts
        ' toward the first entry's length.
        DrawDefaultMatrixColours()

        _newPatternTemp = _newPattern

        _newPattern = ""

        pgbPatternProgress.Value = 0
        pgbPatternProgress.Maximum = Core.User.GetPinGridMIPLength(_newPatternTemp)

        cmdSet.Enabled = False
        cmdClear.Focus()
    End Sub

    Private Sub cmdBrowseTemplate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdBrowseTemplate.Click
        Dim regTmp As New Registry
        ' Opens the file dialog in the program folder and copies the chosen name into the path
        ' box, whose TextChanged handler decides whether Next is enabled.
        ofdHTMLTemplate.InitialDirectory = Common.GetProgramFolder()
        ofdHTMLTemplate.ShowDialog()
        txtHTMLTemplatePath.Text = ofdHTMLTemplate.FileName
    End Sub

    Private Sub txtHTMLTemplatePath_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtHTMLTemplatePath.TextChanged
        ' Next needs a path that points to an existing file.
        If (Not String.IsNullOrEmpty(txtHTMLTemplatePath.Text)) AndAlso (IO.File.Exists(txtHTMLTemplatePath.Text)) Then
            cmdNext.Enabled = True
        Else
            cmdNext.Enabled = False
        End If
    End Sub

    Private Sub rbt6x6_rbt8x8_CheckedChanged(sender As Object, e As EventArgs) Handles rbt6x6.CheckedChanged, rbt8x8.CheckedChanged
        ' Any size change redraws the grid and discards whatever pattern was entered, including
        ' when Load preselects a size.
        If (rbt6x6.Checked) Then
            DrawMatrix(6)
        ElseIf (rbt8x8.Checked) Then
            DrawMatrix(8)
        End If
    End Sub

    Private Sub chkEnable2FA_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnable2FA.CheckedChanged
        ' Keeps the dependent 2FA options and the page 7 skip flag in step with the 2FA choice.
        chkRequire2FA.Enabled = chkEnable2FA.Checked
        chkEnableRemoteSeed.Enabled = chkEnable2FA.Checked
        _skipPage7 = Not chkEnable2FA.Checked
    End Sub

    Private Sub chkPinGridEnabled_CheckedChanged(sender As Object, e As EventArgs) Handles chkPinGridEnabled.CheckedChanged
        chkPatternNeverExpires.Enabled = chkPinGridEnabled.Checked
        chkUserMustChangePattern.Enabled = chkPinGridEnabled.Checked
    End Sub

    Private Sub chkEnable2FA_EnabledChanged(sender As Object, e As EventArgs) Handles chkEnable2FA.EnabledChanged
        ' When 2FA becomes unavailable, because the pattern is disabled or the licence is missing
        ' on page 6, its dependents are disabled too. When 2FA becomes available, they follow its
        ' checked state.
        If chkEnable2FA.Enabled = True Then
            chkRequire2FA.Enabled = chkEnable2FA.Checked
            chkEnableRemoteSeed.Enabled = chkEnable2FA.Checked
        Else
            chkRequire2FA.Enabled = False
            chkEnableRemoteSeed.Enabled = False
        End If
    End Sub

    Private Sub cmbDelivery_SelectedIndexChanged(sender As ComboBox, e As EventArgs) Handles cmbDelivery.SelectedIndexChanged
        ' Prompts only when the user changed the selection while the combo has focus, so
        ' assignments from code, such as in Load or the reset to 0, raise no warning. Unlike page
        ' 7, email here accepts either the primary or the secondary address.
        If sender.Focused Then
            Select Case cmbDelivery.SelectedIndex
                Case Core.DeliveryMethods.SMS
                    If (_user IsNot Nothing AndAlso String.IsNullOrEmpty(_user.MobileNumber)) Then
                        MmcMessageBox("The current user account does not have a Cell / Mobile Phone number configured." & vbNewLine & "Add a Cell / Mobile Phone number or select an alternative delivery method.", MessageBoxIcon.Warning, Me)
                        cmbDelivery.SelectedIndex = 0
                    End If
                Case Core.DeliveryMethods.Email
                    If (_user IsNot Nothing AndAlso String.IsNullOrEmpty(_user.MailAddress) AndAlso String.IsNullOrEmpty(_user.MailAddress2)) Then
                        MmcMessageBox("The current user account does not have an email address configured." & vbNewLine & "Add an email address or select an alternative delivery method.", MessageBoxIcon.Warning, Me)
                        cmbDelivery.SelectedIndex = 0
                    End If
            End Select
        End If
        cmbQueueType.Enabled = cmbDelivery.SelectedIndex > 0
        nudTokenLifespan.Enabled = cmbQueueType.SelectedIndex = 1 And cmbDelivery.SelectedIndex > 0
    End Sub

    Private Sub cmbQueueType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbQueueType.SelectedIndexChanged
        ' Queue index 1 with a real delivery method uses a lifespan in days, reset to 1. Anything
        ' else disables the box and shows the policy real-time lifespan in minutes.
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

    Private Sub chkUseSecondaryEmailAddress_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseSecondaryEmailAddress.CheckedChanged
        ' With a loaded account, swaps the address box between the secondary and primary
        ' addresses. With several accounts _user is Nothing and the box is left as it is.
        If _user IsNot Nothing Then
            If chkUseSecondaryEmailAddress.Visible And chkUseSecondaryEmailAddress.Checked Then
                txtEmailAddress.Text = _user.MailAddress2
            Else
                txtEmailAddress.Text = _user.MailAddress
            End If
        End If
    End Sub

End Class
