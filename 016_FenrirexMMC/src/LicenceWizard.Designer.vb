<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LicenceWizard
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LicenceWizard))
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdNext = New System.Windows.Forms.Button()
        Me.cmdBack = New System.Windows.Forms.Button()
        Me.panPage1 = New System.Windows.Forms.Panel()
        Me.lblInternetConnection = New System.Windows.Forms.Label()
        Me.lblPage1Text = New System.Windows.Forms.Label()
        Me.lblContinue = New System.Windows.Forms.Label()
        Me.lblWelcome = New System.Windows.Forms.Label()
        Me.picPage1 = New System.Windows.Forms.PictureBox()
        Me.gpbLineBottom = New System.Windows.Forms.GroupBox()
        Me.panPage5 = New System.Windows.Forms.Panel()
        Me.gbpAvailableProducts = New System.Windows.Forms.GroupBox()
        Me.chkMfaLicence = New System.Windows.Forms.CheckBox()
        Me.chkPsmLicence = New System.Windows.Forms.CheckBox()
        Me.lblPage5Text = New System.Windows.Forms.Label()
        Me.panHeader = New System.Windows.Forms.Panel()
        Me.lblHeaderText = New System.Windows.Forms.Label()
        Me.lblHeaderHeading = New System.Windows.Forms.Label()
        Me.gpbLineTop = New System.Windows.Forms.GroupBox()
        Me.panContactIcon = New System.Windows.Forms.Panel()
        Me.panPage6 = New System.Windows.Forms.Panel()
        Me.lblPage6Text = New System.Windows.Forms.Label()
        Me.panPage4 = New System.Windows.Forms.Panel()
        Me.nudNumberOfLicences = New System.Windows.Forms.NumericUpDown()
        Me.lblNumberOfLicences = New System.Windows.Forms.Label()
        Me.txtPhone = New System.Windows.Forms.TextBox()
        Me.lblPhone = New System.Windows.Forms.Label()
        Me.txtEmail = New System.Windows.Forms.TextBox()
        Me.lblEmail = New System.Windows.Forms.Label()
        Me.txtCompanyName = New System.Windows.Forms.TextBox()
        Me.lblCompanyName = New System.Windows.Forms.Label()
        Me.txtContactName = New System.Windows.Forms.TextBox()
        Me.lblContactName = New System.Windows.Forms.Label()
        Me.lblPage4Text = New System.Windows.Forms.Label()
        Me.panPage10 = New System.Windows.Forms.Panel()
        Me.lblPage10Text = New System.Windows.Forms.Label()
        Me.panPage11 = New System.Windows.Forms.Panel()
        Me.rtbProgress = New System.Windows.Forms.RichTextBox()
        Me.prbProgress = New System.Windows.Forms.ProgressBar()
        Me.lblPage11Text = New System.Windows.Forms.Label()
        Me.panPage2 = New System.Windows.Forms.Panel()
        Me.gbpCurrentLicenceInformation = New System.Windows.Forms.GroupBox()
        Me.cmbProduct = New System.Windows.Forms.ComboBox()
        Me.lblProduct = New System.Windows.Forms.Label()
        Me.txtNumberOfUsers = New System.Windows.Forms.TextBox()
        Me.txtLicenceKey = New System.Windows.Forms.TextBox()
        Me.lblNumberOfUsers = New System.Windows.Forms.Label()
        Me.txtExpiryDate = New System.Windows.Forms.TextBox()
        Me.lblExpiryDate = New System.Windows.Forms.Label()
        Me.txtLicenceCompany = New System.Windows.Forms.TextBox()
        Me.lblLicenceKey = New System.Windows.Forms.Label()
        Me.lblLicenceCompany = New System.Windows.Forms.Label()
        Me.lblPage2Text = New System.Windows.Forms.Label()
        Me.panPage3 = New System.Windows.Forms.Panel()
        Me.rbtGetFreeLicence = New System.Windows.Forms.RadioButton()
        Me.cmdImportOfflineLicenceBrowse = New System.Windows.Forms.Button()
        Me.rbtImportLicenceFile = New System.Windows.Forms.RadioButton()
        Me.rbtLicenceKey = New System.Windows.Forms.RadioButton()
        Me.rbtGetTrialLicence = New System.Windows.Forms.RadioButton()
        Me.grpExtistingLicenceKey = New System.Windows.Forms.GroupBox()
        Me.lblExistingLicenceKey = New System.Windows.Forms.Label()
        Me.txtExistingLicenceKey = New System.Windows.Forms.TextBox()
        Me.lblPage3Text = New System.Windows.Forms.Label()
        Me.panPage8 = New System.Windows.Forms.Panel()
        Me.lblPage8Text = New System.Windows.Forms.Label()
        Me.panPage9 = New System.Windows.Forms.Panel()
        Me.lblPage9Text = New System.Windows.Forms.Label()
        Me.panPage7 = New System.Windows.Forms.Panel()
        Me.lblPage7Text = New System.Windows.Forms.Label()
        Me.erpProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.ofdImportLicenceFile = New System.Windows.Forms.OpenFileDialog()
        Me.cmdRetry = New System.Windows.Forms.Button()
        Me.panPage1.SuspendLayout()
        CType(Me.picPage1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.panPage5.SuspendLayout()
        Me.gbpAvailableProducts.SuspendLayout()
        Me.panHeader.SuspendLayout()
        Me.panPage6.SuspendLayout()
        Me.panPage4.SuspendLayout()
        CType(Me.nudNumberOfLicences, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.panPage10.SuspendLayout()
        Me.panPage11.SuspendLayout()
        Me.panPage2.SuspendLayout()
        Me.gbpCurrentLicenceInformation.SuspendLayout()
        Me.panPage3.SuspendLayout()
        Me.grpExtistingLicenceKey.SuspendLayout()
        Me.panPage8.SuspendLayout()
        Me.panPage9.SuspendLayout()
        Me.panPage7.SuspendLayout()
        CType(Me.erpProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdCancel.Location = New System.Drawing.Point(415, 328)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 103
        Me.cmdCancel.Text = "Cancel"
        '
        'cmdNext
        '
        Me.cmdNext.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdNext.Location = New System.Drawing.Point(330, 328)
        Me.cmdNext.Name = "cmdNext"
        Me.cmdNext.Size = New System.Drawing.Size(75, 23)
        Me.cmdNext.TabIndex = 101
        Me.cmdNext.Text = "&Next >"
        '
        'cmdBack
        '
        Me.cmdBack.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdBack.Location = New System.Drawing.Point(255, 328)
        Me.cmdBack.Name = "cmdBack"
        Me.cmdBack.Size = New System.Drawing.Size(75, 23)
        Me.cmdBack.TabIndex = 100
        Me.cmdBack.Text = "< &Back"
        '
        'panPage1
        '
        Me.panPage1.BackColor = System.Drawing.SystemColors.Window
        Me.panPage1.Controls.Add(Me.lblInternetConnection)
        Me.panPage1.Controls.Add(Me.lblPage1Text)
        Me.panPage1.Controls.Add(Me.lblContinue)
        Me.panPage1.Controls.Add(Me.lblWelcome)
        Me.panPage1.Controls.Add(Me.picPage1)
        Me.panPage1.Location = New System.Drawing.Point(0, 0)
        Me.panPage1.Name = "panPage1"
        Me.panPage1.Size = New System.Drawing.Size(500, 313)
        Me.panPage1.TabIndex = 12
        '
        'lblInternetConnection
        '
        Me.lblInternetConnection.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblInternetConnection.ForeColor = System.Drawing.Color.Red
        Me.lblInternetConnection.Location = New System.Drawing.Point(176, 201)
        Me.lblInternetConnection.Name = "lblInternetConnection"
        Me.lblInternetConnection.Size = New System.Drawing.Size(306, 69)
        Me.lblInternetConnection.TabIndex = 29
        Me.lblInternetConnection.Text = "Internet Connection"
        Me.lblInternetConnection.Visible = False
        '
        'lblPage1Text
        '
        Me.lblPage1Text.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblPage1Text.Location = New System.Drawing.Point(176, 102)
        Me.lblPage1Text.Name = "lblPage1Text"
        Me.lblPage1Text.Size = New System.Drawing.Size(306, 96)
        Me.lblPage1Text.TabIndex = 3
        Me.lblPage1Text.Text = "Introduction"
        '
        'lblContinue
        '
        Me.lblContinue.AutoSize = True
        Me.lblContinue.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblContinue.Location = New System.Drawing.Point(176, 280)
        Me.lblContinue.Name = "lblContinue"
        Me.lblContinue.Size = New System.Drawing.Size(120, 13)
        Me.lblContinue.TabIndex = 2
        Me.lblContinue.Text = "To continue, click Next."
        '
        'lblWelcome
        '
        Me.lblWelcome.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblWelcome.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWelcome.Location = New System.Drawing.Point(176, 21)
        Me.lblWelcome.Name = "lblWelcome"
        Me.lblWelcome.Size = New System.Drawing.Size(306, 74)
        Me.lblWelcome.TabIndex = 0
        Me.lblWelcome.Text = "Welcome to the Wizard"
        '
        'picPage1
        '
        Me.picPage1.BackColor = System.Drawing.SystemColors.HotTrack
        Me.picPage1.ErrorImage = Nothing
        Me.picPage1.Image = My.Resources.Resources.MMC_Wizard_Licencing
        Me.picPage1.InitialImage = Nothing
        Me.picPage1.Location = New System.Drawing.Point(0, 0)
        Me.picPage1.Name = "picPage1"
        Me.picPage1.Size = New System.Drawing.Size(164, 313)
        Me.picPage1.TabIndex = 1
        Me.picPage1.TabStop = False
        '
        'gpbLineBottom
        '
        Me.gpbLineBottom.BackColor = System.Drawing.SystemColors.Window
        Me.gpbLineBottom.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.gpbLineBottom.Location = New System.Drawing.Point(0, 311)
        Me.gpbLineBottom.Name = "gpbLineBottom"
        Me.gpbLineBottom.Size = New System.Drawing.Size(500, 4)
        Me.gpbLineBottom.TabIndex = 13
        Me.gpbLineBottom.TabStop = False
        '
        'panPage5
        '
        Me.panPage5.BackColor = System.Drawing.SystemColors.Control
        Me.panPage5.Controls.Add(Me.gbpAvailableProducts)
        Me.panPage5.Controls.Add(Me.lblPage5Text)
        Me.panPage5.Location = New System.Drawing.Point(39, 714)
        Me.panPage5.Name = "panPage5"
        Me.panPage5.Size = New System.Drawing.Size(500, 253)
        Me.panPage5.TabIndex = 13
        '
        'gbpAvailableProducts
        '
        Me.gbpAvailableProducts.Controls.Add(Me.chkMfaLicence)
        Me.gbpAvailableProducts.Controls.Add(Me.chkPsmLicence)
        Me.gbpAvailableProducts.Location = New System.Drawing.Point(92, 80)
        Me.gbpAvailableProducts.Name = "gbpAvailableProducts"
        Me.gbpAvailableProducts.Size = New System.Drawing.Size(317, 96)
        Me.gbpAvailableProducts.TabIndex = 50
        Me.gbpAvailableProducts.TabStop = False
        Me.gbpAvailableProducts.Text = "Available Products:"
        '
        'chkMfaLicence
        '
        Me.chkMfaLicence.AutoSize = True
        Me.chkMfaLicence.Location = New System.Drawing.Point(20, 32)
        Me.chkMfaLicence.Name = "chkMfaLicence"
        Me.chkMfaLicence.Size = New System.Drawing.Size(152, 17)
        Me.chkMfaLicence.TabIndex = 51
        Me.chkMfaLicence.Text = "Multi-Factor Authentication"
        Me.chkMfaLicence.UseVisualStyleBackColor = True
        '
        'chkPsmLicence
        '
        Me.chkPsmLicence.AutoSize = True
        Me.chkPsmLicence.Location = New System.Drawing.Point(20, 56)
        Me.chkPsmLicence.Name = "chkPsmLicence"
        Me.chkPsmLicence.Size = New System.Drawing.Size(178, 17)
        Me.chkPsmLicence.TabIndex = 52
        Me.chkPsmLicence.Text = "Password Security Management"
        Me.chkPsmLicence.UseVisualStyleBackColor = True
        '
        'lblPage5Text
        '
        Me.lblPage5Text.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblPage5Text.Location = New System.Drawing.Point(27, 20)
        Me.lblPage5Text.Name = "lblPage5Text"
        Me.lblPage5Text.Size = New System.Drawing.Size(440, 60)
        Me.lblPage5Text.TabIndex = 7
        Me.lblPage5Text.Text = "Page5Text"
        '
        'panHeader
        '
        Me.panHeader.BackColor = System.Drawing.SystemColors.Window
        Me.panHeader.Controls.Add(Me.lblHeaderText)
        Me.panHeader.Controls.Add(Me.lblHeaderHeading)
        Me.panHeader.Controls.Add(Me.gpbLineTop)
        Me.panHeader.Controls.Add(Me.panContactIcon)
        Me.panHeader.Location = New System.Drawing.Point(510, 0)
        Me.panHeader.Name = "panHeader"
        Me.panHeader.Size = New System.Drawing.Size(500, 60)
        Me.panHeader.TabIndex = 14
        '
        'lblHeaderText
        '
        Me.lblHeaderText.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblHeaderText.Location = New System.Drawing.Point(40, 26)
        Me.lblHeaderText.Name = "lblHeaderText"
        Me.lblHeaderText.Size = New System.Drawing.Size(404, 21)
        Me.lblHeaderText.TabIndex = 17
        Me.lblHeaderText.Text = "Header Text"
        '
        'lblHeaderHeading
        '
        Me.lblHeaderHeading.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblHeaderHeading.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.139131!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHeaderHeading.Location = New System.Drawing.Point(22, 11)
        Me.lblHeaderHeading.Name = "lblHeaderHeading"
        Me.lblHeaderHeading.Size = New System.Drawing.Size(422, 16)
        Me.lblHeaderHeading.TabIndex = 16
        Me.lblHeaderHeading.Text = "Header Heading"
        '
        'gpbLineTop
        '
        Me.gpbLineTop.BackColor = System.Drawing.SystemColors.Window
        Me.gpbLineTop.Location = New System.Drawing.Point(0, 56)
        Me.gpbLineTop.Name = "gpbLineTop"
        Me.gpbLineTop.Size = New System.Drawing.Size(500, 4)
        Me.gpbLineTop.TabIndex = 15
        Me.gpbLineTop.TabStop = False
        '
        'panContactIcon
        '
        Me.panContactIcon.BackgroundImage = CType(resources.GetObject("panContactIcon.BackgroundImage"), System.Drawing.Image)
        Me.panContactIcon.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.panContactIcon.Location = New System.Drawing.Point(446, 3)
        Me.panContactIcon.Name = "panContactIcon"
        Me.panContactIcon.Size = New System.Drawing.Size(48, 51)
        Me.panContactIcon.TabIndex = 20
        '
        'panPage6
        '
        Me.panPage6.BackColor = System.Drawing.SystemColors.Control
        Me.panPage6.Controls.Add(Me.lblPage6Text)
        Me.panPage6.Location = New System.Drawing.Point(136, 650)
        Me.panPage6.Name = "panPage6"
        Me.panPage6.Size = New System.Drawing.Size(500, 253)
        Me.panPage6.TabIndex = 14
        '
        'lblPage6Text
        '
        Me.lblPage6Text.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblPage6Text.Location = New System.Drawing.Point(27, 20)
        Me.lblPage6Text.Name = "lblPage6Text"
        Me.lblPage6Text.Size = New System.Drawing.Size(440, 60)
        Me.lblPage6Text.TabIndex = 6
        Me.lblPage6Text.Text = "Page6Text"
        '
        'panPage4
        '
        Me.panPage4.BackColor = System.Drawing.SystemColors.Control
        Me.panPage4.Controls.Add(Me.nudNumberOfLicences)
        Me.panPage4.Controls.Add(Me.lblNumberOfLicences)
        Me.panPage4.Controls.Add(Me.txtPhone)
        Me.panPage4.Controls.Add(Me.lblPhone)
        Me.panPage4.Controls.Add(Me.txtEmail)
        Me.panPage4.Controls.Add(Me.lblEmail)
        Me.panPage4.Controls.Add(Me.txtCompanyName)
        Me.panPage4.Controls.Add(Me.lblCompanyName)
        Me.panPage4.Controls.Add(Me.txtContactName)
        Me.panPage4.Controls.Add(Me.lblContactName)
        Me.panPage4.Controls.Add(Me.lblPage4Text)
        Me.panPage4.Location = New System.Drawing.Point(510, 362)
        Me.panPage4.Name = "panPage4"
        Me.panPage4.Size = New System.Drawing.Size(500, 253)
        Me.panPage4.TabIndex = 15
        '
        'nudNumberOfLicences
        '
        Me.nudNumberOfLicences.Location = New System.Drawing.Point(160, 191)
        Me.nudNumberOfLicences.Maximum = New Decimal(New Integer() {9999999, 0, 0, 0})
        Me.nudNumberOfLicences.Name = "nudNumberOfLicences"
        Me.nudNumberOfLicences.Size = New System.Drawing.Size(68, 20)
        Me.nudNumberOfLicences.TabIndex = 40
        '
        'lblNumberOfLicences
        '
        Me.lblNumberOfLicences.Location = New System.Drawing.Point(38, 189)
        Me.lblNumberOfLicences.Name = "lblNumberOfLicences"
        Me.lblNumberOfLicences.Size = New System.Drawing.Size(116, 20)
        Me.lblNumberOfLicences.TabIndex = 45
        Me.lblNumberOfLicences.Text = "Number of Users:"
        Me.lblNumberOfLicences.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtPhone
        '
        Me.txtPhone.Location = New System.Drawing.Point(160, 164)
        Me.txtPhone.Name = "txtPhone"
        Me.txtPhone.Size = New System.Drawing.Size(156, 20)
        Me.txtPhone.TabIndex = 39
        '
        'lblPhone
        '
        Me.lblPhone.Location = New System.Drawing.Point(54, 163)
        Me.lblPhone.Name = "lblPhone"
        Me.lblPhone.Size = New System.Drawing.Size(100, 20)
        Me.lblPhone.TabIndex = 44
        Me.lblPhone.Text = "Tel Number:"
        Me.lblPhone.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtEmail
        '
        Me.txtEmail.Location = New System.Drawing.Point(160, 137)
        Me.txtEmail.Name = "txtEmail"
        Me.txtEmail.Size = New System.Drawing.Size(210, 20)
        Me.txtEmail.TabIndex = 38
        '
        'lblEmail
        '
        Me.lblEmail.Location = New System.Drawing.Point(54, 136)
        Me.lblEmail.Name = "lblEmail"
        Me.lblEmail.Size = New System.Drawing.Size(100, 20)
        Me.lblEmail.TabIndex = 43
        Me.lblEmail.Text = "Email Address:"
        Me.lblEmail.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtCompanyName
        '
        Me.txtCompanyName.Location = New System.Drawing.Point(160, 110)
        Me.txtCompanyName.Name = "txtCompanyName"
        Me.txtCompanyName.Size = New System.Drawing.Size(210, 20)
        Me.txtCompanyName.TabIndex = 37
        '
        'lblCompanyName
        '
        Me.lblCompanyName.Location = New System.Drawing.Point(54, 109)
        Me.lblCompanyName.Name = "lblCompanyName"
        Me.lblCompanyName.Size = New System.Drawing.Size(100, 20)
        Me.lblCompanyName.TabIndex = 42
        Me.lblCompanyName.Text = "Company:"
        Me.lblCompanyName.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtContactName
        '
        Me.txtContactName.Location = New System.Drawing.Point(160, 83)
        Me.txtContactName.Name = "txtContactName"
        Me.txtContactName.Size = New System.Drawing.Size(210, 20)
        Me.txtContactName.TabIndex = 36
        '
        'lblContactName
        '
        Me.lblContactName.Location = New System.Drawing.Point(54, 82)
        Me.lblContactName.Name = "lblContactName"
        Me.lblContactName.Size = New System.Drawing.Size(100, 20)
        Me.lblContactName.TabIndex = 41
        Me.lblContactName.Text = "Contact Name:"
        Me.lblContactName.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblPage4Text
        '
        Me.lblPage4Text.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblPage4Text.Location = New System.Drawing.Point(27, 20)
        Me.lblPage4Text.Name = "lblPage4Text"
        Me.lblPage4Text.Size = New System.Drawing.Size(440, 60)
        Me.lblPage4Text.TabIndex = 7
        Me.lblPage4Text.Text = "Page4Text"
        '
        'panPage10
        '
        Me.panPage10.BackColor = System.Drawing.SystemColors.Control
        Me.panPage10.Controls.Add(Me.lblPage10Text)
        Me.panPage10.Location = New System.Drawing.Point(426, 625)
        Me.panPage10.Name = "panPage10"
        Me.panPage10.Size = New System.Drawing.Size(500, 253)
        Me.panPage10.TabIndex = 15
        '
        'lblPage10Text
        '
        Me.lblPage10Text.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblPage10Text.Location = New System.Drawing.Point(27, 20)
        Me.lblPage10Text.Name = "lblPage10Text"
        Me.lblPage10Text.Size = New System.Drawing.Size(440, 190)
        Me.lblPage10Text.TabIndex = 6
        Me.lblPage10Text.Text = "Page10Text"
        '
        'panPage11
        '
        Me.panPage11.BackColor = System.Drawing.SystemColors.Control
        Me.panPage11.Controls.Add(Me.rtbProgress)
        Me.panPage11.Controls.Add(Me.prbProgress)
        Me.panPage11.Controls.Add(Me.lblPage11Text)
        Me.panPage11.Location = New System.Drawing.Point(942, 625)
        Me.panPage11.Name = "panPage11"
        Me.panPage11.Size = New System.Drawing.Size(500, 253)
        Me.panPage11.TabIndex = 15
        '
        'rtbProgress
        '
        Me.rtbProgress.BackColor = System.Drawing.SystemColors.Window
        Me.rtbProgress.Cursor = System.Windows.Forms.Cursors.Default
        Me.rtbProgress.DetectUrls = False
        Me.rtbProgress.Location = New System.Drawing.Point(27, 39)
        Me.rtbProgress.Name = "rtbProgress"
        Me.rtbProgress.ReadOnly = True
        Me.rtbProgress.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.ForcedVertical
        Me.rtbProgress.Size = New System.Drawing.Size(446, 161)
        Me.rtbProgress.TabIndex = 8
        Me.rtbProgress.Text = ""
        '
        'prbProgress
        '
        Me.prbProgress.Location = New System.Drawing.Point(27, 214)
        Me.prbProgress.Maximum = 4
        Me.prbProgress.Name = "prbProgress"
        Me.prbProgress.Size = New System.Drawing.Size(446, 23)
        Me.prbProgress.Step = 1
        Me.prbProgress.TabIndex = 6
        '
        'lblPage11Text
        '
        Me.lblPage11Text.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblPage11Text.Location = New System.Drawing.Point(27, 20)
        Me.lblPage11Text.Name = "lblPage11Text"
        Me.lblPage11Text.Size = New System.Drawing.Size(440, 60)
        Me.lblPage11Text.TabIndex = 5
        Me.lblPage11Text.Text = "Page11Text"
        '
        'panPage2
        '
        Me.panPage2.BackColor = System.Drawing.SystemColors.Control
        Me.panPage2.Controls.Add(Me.gbpCurrentLicenceInformation)
        Me.panPage2.Controls.Add(Me.lblPage2Text)
        Me.panPage2.Location = New System.Drawing.Point(510, 62)
        Me.panPage2.Name = "panPage2"
        Me.panPage2.Size = New System.Drawing.Size(500, 253)
        Me.panPage2.TabIndex = 16
        '
        'gbpCurrentLicenceInformation
        '
        Me.gbpCurrentLicenceInformation.Controls.Add(Me.cmbProduct)
        Me.gbpCurrentLicenceInformation.Controls.Add(Me.lblProduct)
        Me.gbpCurrentLicenceInformation.Controls.Add(Me.txtNumberOfUsers)
        Me.gbpCurrentLicenceInformation.Controls.Add(Me.txtLicenceKey)
        Me.gbpCurrentLicenceInformation.Controls.Add(Me.lblNumberOfUsers)
        Me.gbpCurrentLicenceInformation.Controls.Add(Me.txtExpiryDate)
        Me.gbpCurrentLicenceInformation.Controls.Add(Me.lblExpiryDate)
        Me.gbpCurrentLicenceInformation.Controls.Add(Me.txtLicenceCompany)
        Me.gbpCurrentLicenceInformation.Controls.Add(Me.lblLicenceKey)
        Me.gbpCurrentLicenceInformation.Controls.Add(Me.lblLicenceCompany)
        Me.gbpCurrentLicenceInformation.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.gbpCurrentLicenceInformation.Location = New System.Drawing.Point(60, 67)
        Me.gbpCurrentLicenceInformation.Name = "gbpCurrentLicenceInformation"
        Me.gbpCurrentLicenceInformation.Size = New System.Drawing.Size(380, 160)
        Me.gbpCurrentLicenceInformation.TabIndex = 10
        Me.gbpCurrentLicenceInformation.TabStop = False
        Me.gbpCurrentLicenceInformation.Text = "Current Licence Information"
        '
        'cmbProduct
        '
        Me.cmbProduct.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.cmbProduct.CausesValidation = False
        Me.cmbProduct.Location = New System.Drawing.Point(123, 29)
        Me.cmbProduct.Name = "cmbProduct"
        Me.cmbProduct.Size = New System.Drawing.Size(219, 21)
        Me.cmbProduct.TabIndex = 11
        '
        'lblProduct
        '
        Me.lblProduct.AutoSize = True
        Me.lblProduct.Location = New System.Drawing.Point(20, 32)
        Me.lblProduct.Name = "lblProduct"
        Me.lblProduct.Size = New System.Drawing.Size(47, 13)
        Me.lblProduct.TabIndex = 62
        Me.lblProduct.Text = "Product:"
        '
        'txtNumberOfUsers
        '
        Me.txtNumberOfUsers.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtNumberOfUsers.CausesValidation = False
        Me.txtNumberOfUsers.Cursor = System.Windows.Forms.Cursors.Default
        Me.txtNumberOfUsers.Location = New System.Drawing.Point(123, 128)
        Me.txtNumberOfUsers.Name = "txtNumberOfUsers"
        Me.txtNumberOfUsers.ReadOnly = True
        Me.txtNumberOfUsers.Size = New System.Drawing.Size(219, 13)
        Me.txtNumberOfUsers.TabIndex = 61
        Me.txtNumberOfUsers.TabStop = False
        Me.txtNumberOfUsers.Text = "txtNumberOfUsers"
        '
        'txtLicenceKey
        '
        Me.txtLicenceKey.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtLicenceKey.CausesValidation = False
        Me.txtLicenceKey.Location = New System.Drawing.Point(123, 56)
        Me.txtLicenceKey.Name = "txtLicenceKey"
        Me.txtLicenceKey.ReadOnly = True
        Me.txtLicenceKey.Size = New System.Drawing.Size(219, 13)
        Me.txtLicenceKey.TabIndex = 55
        Me.txtLicenceKey.TabStop = False
        Me.txtLicenceKey.Text = "txtLicenceKey"
        '
        'lblNumberOfUsers
        '
        Me.lblNumberOfUsers.AutoSize = True
        Me.lblNumberOfUsers.Location = New System.Drawing.Point(20, 128)
        Me.lblNumberOfUsers.Name = "lblNumberOfUsers"
        Me.lblNumberOfUsers.Size = New System.Drawing.Size(89, 13)
        Me.lblNumberOfUsers.TabIndex = 60
        Me.lblNumberOfUsers.Text = "Number of Users:"
        '
        'txtExpiryDate
        '
        Me.txtExpiryDate.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtExpiryDate.CausesValidation = False
        Me.txtExpiryDate.Cursor = System.Windows.Forms.Cursors.Default
        Me.txtExpiryDate.Location = New System.Drawing.Point(123, 104)
        Me.txtExpiryDate.Name = "txtExpiryDate"
        Me.txtExpiryDate.ReadOnly = True
        Me.txtExpiryDate.Size = New System.Drawing.Size(219, 13)
        Me.txtExpiryDate.TabIndex = 59
        Me.txtExpiryDate.TabStop = False
        Me.txtExpiryDate.Text = "txtExpiryDate"
        '
        'lblExpiryDate
        '
        Me.lblExpiryDate.AutoSize = True
        Me.lblExpiryDate.Location = New System.Drawing.Point(20, 104)
        Me.lblExpiryDate.Name = "lblExpiryDate"
        Me.lblExpiryDate.Size = New System.Drawing.Size(64, 13)
        Me.lblExpiryDate.TabIndex = 58
        Me.lblExpiryDate.Text = "Expiry Date:"
        '
        'txtLicenceCompany
        '
        Me.txtLicenceCompany.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtLicenceCompany.CausesValidation = False
        Me.txtLicenceCompany.Cursor = System.Windows.Forms.Cursors.Default
        Me.txtLicenceCompany.Location = New System.Drawing.Point(123, 80)
        Me.txtLicenceCompany.Name = "txtLicenceCompany"
        Me.txtLicenceCompany.ReadOnly = True
        Me.txtLicenceCompany.Size = New System.Drawing.Size(219, 13)
        Me.txtLicenceCompany.TabIndex = 57
        Me.txtLicenceCompany.TabStop = False
        Me.txtLicenceCompany.Text = "txtLicenceCompany"
        '
        'lblLicenceKey
        '
        Me.lblLicenceKey.AutoSize = True
        Me.lblLicenceKey.Location = New System.Drawing.Point(20, 56)
        Me.lblLicenceKey.Name = "lblLicenceKey"
        Me.lblLicenceKey.Size = New System.Drawing.Size(69, 13)
        Me.lblLicenceKey.TabIndex = 56
        Me.lblLicenceKey.Text = "Licence Key:"
        '
        'lblLicenceCompany
        '
        Me.lblLicenceCompany.AutoSize = True
        Me.lblLicenceCompany.Location = New System.Drawing.Point(20, 80)
        Me.lblLicenceCompany.Name = "lblLicenceCompany"
        Me.lblLicenceCompany.Size = New System.Drawing.Size(85, 13)
        Me.lblLicenceCompany.TabIndex = 54
        Me.lblLicenceCompany.Text = "Company Name:"
        '
        'lblPage2Text
        '
        Me.lblPage2Text.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblPage2Text.Location = New System.Drawing.Point(27, 20)
        Me.lblPage2Text.Name = "lblPage2Text"
        Me.lblPage2Text.Size = New System.Drawing.Size(440, 60)
        Me.lblPage2Text.TabIndex = 7
        Me.lblPage2Text.Text = "Page2Text"
        '
        'panPage3
        '
        Me.panPage3.BackColor = System.Drawing.SystemColors.Control
        Me.panPage3.Controls.Add(Me.rbtGetFreeLicence)
        Me.panPage3.Controls.Add(Me.cmdImportOfflineLicenceBrowse)
        Me.panPage3.Controls.Add(Me.rbtImportLicenceFile)
        Me.panPage3.Controls.Add(Me.rbtLicenceKey)
        Me.panPage3.Controls.Add(Me.rbtGetTrialLicence)
        Me.panPage3.Controls.Add(Me.grpExtistingLicenceKey)
        Me.panPage3.Controls.Add(Me.lblPage3Text)
        Me.panPage3.Location = New System.Drawing.Point(0, 362)
        Me.panPage3.Name = "panPage3"
        Me.panPage3.Size = New System.Drawing.Size(500, 253)
        Me.panPage3.TabIndex = 17
        '
        'rbtGetFreeLicence
        '
        Me.rbtGetFreeLicence.AutoSize = True
        Me.rbtGetFreeLicence.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rbtGetFreeLicence.Location = New System.Drawing.Point(110, 65)
        Me.rbtGetFreeLicence.Name = "rbtGetFreeLicence"
        Me.rbtGetFreeLicence.Size = New System.Drawing.Size(153, 18)
        Me.rbtGetFreeLicence.TabIndex = 27
        Me.rbtGetFreeLicence.TabStop = True
        Me.rbtGetFreeLicence.Text = "Get a free 10 user licence"
        Me.rbtGetFreeLicence.UseVisualStyleBackColor = True
        '
        'cmdImportOfflineLicenceBrowse
        '
        Me.cmdImportOfflineLicenceBrowse.Location = New System.Drawing.Point(334, 116)
        Me.cmdImportOfflineLicenceBrowse.Name = "cmdImportOfflineLicenceBrowse"
        Me.cmdImportOfflineLicenceBrowse.Size = New System.Drawing.Size(75, 23)
        Me.cmdImportOfflineLicenceBrowse.TabIndex = 26
        Me.cmdImportOfflineLicenceBrowse.Text = "Browse..."
        Me.cmdImportOfflineLicenceBrowse.UseVisualStyleBackColor = True
        '
        'rbtImportLicenceFile
        '
        Me.rbtImportLicenceFile.AutoSize = True
        Me.rbtImportLicenceFile.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rbtImportLicenceFile.Location = New System.Drawing.Point(110, 119)
        Me.rbtImportLicenceFile.Name = "rbtImportLicenceFile"
        Me.rbtImportLicenceFile.Size = New System.Drawing.Size(122, 18)
        Me.rbtImportLicenceFile.TabIndex = 23
        Me.rbtImportLicenceFile.Text = "Import a licence file"
        Me.rbtImportLicenceFile.UseVisualStyleBackColor = True
        '
        'rbtLicenceKey
        '
        Me.rbtLicenceKey.AutoSize = True
        Me.rbtLicenceKey.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rbtLicenceKey.Location = New System.Drawing.Point(110, 146)
        Me.rbtLicenceKey.Name = "rbtLicenceKey"
        Me.rbtLicenceKey.Size = New System.Drawing.Size(90, 18)
        Me.rbtLicenceKey.TabIndex = 24
        Me.rbtLicenceKey.Text = "Licence Key"
        Me.rbtLicenceKey.UseVisualStyleBackColor = True
        '
        'rbtGetTrialLicence
        '
        Me.rbtGetTrialLicence.AutoSize = True
        Me.rbtGetTrialLicence.Checked = True
        Me.rbtGetTrialLicence.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rbtGetTrialLicence.Location = New System.Drawing.Point(110, 92)
        Me.rbtGetTrialLicence.Name = "rbtGetTrialLicence"
        Me.rbtGetTrialLicence.Size = New System.Drawing.Size(148, 18)
        Me.rbtGetTrialLicence.TabIndex = 22
        Me.rbtGetTrialLicence.TabStop = True
        Me.rbtGetTrialLicence.Text = "Get a 30 day trial licence"
        Me.rbtGetTrialLicence.UseVisualStyleBackColor = True
        '
        'grpExtistingLicenceKey
        '
        Me.grpExtistingLicenceKey.Controls.Add(Me.lblExistingLicenceKey)
        Me.grpExtistingLicenceKey.Controls.Add(Me.txtExistingLicenceKey)
        Me.grpExtistingLicenceKey.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.grpExtistingLicenceKey.Location = New System.Drawing.Point(92, 148)
        Me.grpExtistingLicenceKey.Name = "grpExtistingLicenceKey"
        Me.grpExtistingLicenceKey.Size = New System.Drawing.Size(317, 81)
        Me.grpExtistingLicenceKey.TabIndex = 25
        Me.grpExtistingLicenceKey.TabStop = False
        '
        'lblExistingLicenceKey
        '
        Me.lblExistingLicenceKey.AutoSize = True
        Me.lblExistingLicenceKey.Location = New System.Drawing.Point(16, 24)
        Me.lblExistingLicenceKey.Name = "lblExistingLicenceKey"
        Me.lblExistingLicenceKey.Size = New System.Drawing.Size(203, 13)
        Me.lblExistingLicenceKey.TabIndex = 2
        Me.lblExistingLicenceKey.Text = "Enter your licence key (including dashes):"
        '
        'txtExistingLicenceKey
        '
        Me.txtExistingLicenceKey.Location = New System.Drawing.Point(19, 41)
        Me.txtExistingLicenceKey.Name = "txtExistingLicenceKey"
        Me.txtExistingLicenceKey.Size = New System.Drawing.Size(278, 20)
        Me.txtExistingLicenceKey.TabIndex = 21
        '
        'lblPage3Text
        '
        Me.lblPage3Text.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblPage3Text.Location = New System.Drawing.Point(27, 20)
        Me.lblPage3Text.Name = "lblPage3Text"
        Me.lblPage3Text.Size = New System.Drawing.Size(440, 60)
        Me.lblPage3Text.TabIndex = 7
        Me.lblPage3Text.Text = "Page3Text"
        '
        'panPage8
        '
        Me.panPage8.BackColor = System.Drawing.SystemColors.Control
        Me.panPage8.Controls.Add(Me.lblPage8Text)
        Me.panPage8.Location = New System.Drawing.Point(255, 696)
        Me.panPage8.Name = "panPage8"
        Me.panPage8.Size = New System.Drawing.Size(500, 253)
        Me.panPage8.TabIndex = 39
        '
        'lblPage8Text
        '
        Me.lblPage8Text.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblPage8Text.Location = New System.Drawing.Point(27, 20)
        Me.lblPage8Text.Name = "lblPage8Text"
        Me.lblPage8Text.Size = New System.Drawing.Size(440, 60)
        Me.lblPage8Text.TabIndex = 5
        Me.lblPage8Text.Text = "Page8Text"
        '
        'panPage9
        '
        Me.panPage9.BackColor = System.Drawing.SystemColors.Control
        Me.panPage9.Controls.Add(Me.lblPage9Text)
        Me.panPage9.Location = New System.Drawing.Point(354, 650)
        Me.panPage9.Name = "panPage9"
        Me.panPage9.Size = New System.Drawing.Size(500, 253)
        Me.panPage9.TabIndex = 104
        '
        'lblPage9Text
        '
        Me.lblPage9Text.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblPage9Text.Location = New System.Drawing.Point(27, 20)
        Me.lblPage9Text.Name = "lblPage9Text"
        Me.lblPage9Text.Size = New System.Drawing.Size(440, 60)
        Me.lblPage9Text.TabIndex = 6
        Me.lblPage9Text.Text = "Page9Text"
        '
        'panPage7
        '
        Me.panPage7.BackColor = System.Drawing.SystemColors.Control
        Me.panPage7.Controls.Add(Me.lblPage7Text)
        Me.panPage7.Location = New System.Drawing.Point(232, 664)
        Me.panPage7.Name = "panPage7"
        Me.panPage7.Size = New System.Drawing.Size(500, 253)
        Me.panPage7.TabIndex = 105
        '
        'lblPage7Text
        '
        Me.lblPage7Text.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblPage7Text.Location = New System.Drawing.Point(27, 20)
        Me.lblPage7Text.Name = "lblPage7Text"
        Me.lblPage7Text.Size = New System.Drawing.Size(440, 80)
        Me.lblPage7Text.TabIndex = 7
        Me.lblPage7Text.Text = "Page7Text"
        '
        'erpProvider
        '
        Me.erpProvider.ContainerControl = Me
        '
        'ofdImportLicenceFile
        '
        Me.ofdImportLicenceFile.AddExtension = False
        Me.ofdImportLicenceFile.DefaultExt = "lic"
        Me.ofdImportLicenceFile.Filter = "Licence Files|*.lic"
        Me.ofdImportLicenceFile.RestoreDirectory = True
        Me.ofdImportLicenceFile.Title = "Import Licence File"
        '
        'cmdRetry
        '
        Me.cmdRetry.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdRetry.Location = New System.Drawing.Point(174, 328)
        Me.cmdRetry.Name = "cmdRetry"
        Me.cmdRetry.Size = New System.Drawing.Size(75, 23)
        Me.cmdRetry.TabIndex = 107
        Me.cmdRetry.Text = "&Retry"
        Me.cmdRetry.Visible = False
        '
        'LicenceWizard
        '
        Me.AcceptButton = Me.cmdNext
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(1051, 979)
        Me.Controls.Add(Me.panPage5)
        Me.Controls.Add(Me.panPage6)
        Me.Controls.Add(Me.cmdRetry)
        Me.Controls.Add(Me.panPage2)
        Me.Controls.Add(Me.panPage3)
        Me.Controls.Add(Me.panPage11)
        Me.Controls.Add(Me.panPage4)
        Me.Controls.Add(Me.panHeader)
        Me.Controls.Add(Me.panPage1)
        Me.Controls.Add(Me.cmdBack)
        Me.Controls.Add(Me.cmdNext)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.gpbLineBottom)
        Me.Controls.Add(Me.panPage8)
        Me.Controls.Add(Me.panPage7)
        Me.Controls.Add(Me.panPage9)
        Me.Controls.Add(Me.panPage10)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "LicenceWizard"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Wizard"
        Me.TopMost = True
        Me.panPage1.ResumeLayout(False)
        Me.panPage1.PerformLayout()
        CType(Me.picPage1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.panPage5.ResumeLayout(False)
        Me.gbpAvailableProducts.ResumeLayout(False)
        Me.gbpAvailableProducts.PerformLayout()
        Me.panHeader.ResumeLayout(False)
        Me.panPage6.ResumeLayout(False)
        Me.panPage4.ResumeLayout(False)
        Me.panPage4.PerformLayout()
        CType(Me.nudNumberOfLicences, System.ComponentModel.ISupportInitialize).EndInit()
        Me.panPage10.ResumeLayout(False)
        Me.panPage11.ResumeLayout(False)
        Me.panPage2.ResumeLayout(False)
        Me.gbpCurrentLicenceInformation.ResumeLayout(False)
        Me.gbpCurrentLicenceInformation.PerformLayout()
        Me.panPage3.ResumeLayout(False)
        Me.panPage3.PerformLayout()
        Me.grpExtistingLicenceKey.ResumeLayout(False)
        Me.grpExtistingLicenceKey.PerformLayout()
        Me.panPage8.ResumeLayout(False)
        Me.panPage9.ResumeLayout(False)
        Me.panPage7.ResumeLayout(False)
        CType(Me.erpProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents panPage1 As System.Windows.Forms.Panel
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdNext As System.Windows.Forms.Button
    Friend WithEvents lblWelcome As System.Windows.Forms.Label
    Friend WithEvents picPage1 As System.Windows.Forms.PictureBox
    Friend WithEvents cmdBack As System.Windows.Forms.Button
    Friend WithEvents panHeader As System.Windows.Forms.Panel
    Friend WithEvents gpbLineBottom As System.Windows.Forms.GroupBox
    Friend WithEvents gpbLineTop As System.Windows.Forms.GroupBox
    Friend WithEvents lblHeaderHeading As System.Windows.Forms.Label
    Friend WithEvents lblHeaderText As System.Windows.Forms.Label
    Friend WithEvents panPage5 As System.Windows.Forms.Panel
    Friend WithEvents panPage6 As System.Windows.Forms.Panel
    Friend WithEvents panPage4 As System.Windows.Forms.Panel
    Friend WithEvents lblPage1Text As System.Windows.Forms.Label
    Friend WithEvents lblContinue As System.Windows.Forms.Label
    Friend WithEvents panPage10 As System.Windows.Forms.Panel
    Friend WithEvents panPage11 As System.Windows.Forms.Panel
    Friend WithEvents lblPage11Text As System.Windows.Forms.Label
    Friend WithEvents lblPage10Text As System.Windows.Forms.Label
    Friend WithEvents prbProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents rtbProgress As System.Windows.Forms.RichTextBox
    Friend WithEvents panPage2 As System.Windows.Forms.Panel
    Friend WithEvents panPage3 As System.Windows.Forms.Panel
    Friend WithEvents panPage8 As System.Windows.Forms.Panel
    Friend WithEvents lblPage8Text As System.Windows.Forms.Label
    Friend WithEvents panPage9 As System.Windows.Forms.Panel
    Friend WithEvents lblPage9Text As System.Windows.Forms.Label
    Friend WithEvents panPage7 As System.Windows.Forms.Panel
    Friend WithEvents lblPage6Text As System.Windows.Forms.Label
    Friend WithEvents lblPage5Text As System.Windows.Forms.Label
    Friend WithEvents lblPage4Text As System.Windows.Forms.Label
    Friend WithEvents lblPage2Text As System.Windows.Forms.Label
    Friend WithEvents lblPage3Text As System.Windows.Forms.Label
    Friend WithEvents erpProvider As System.Windows.Forms.ErrorProvider
    Friend WithEvents panContactIcon As System.Windows.Forms.Panel
    Friend WithEvents ofdImportLicenceFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents cmdRetry As System.Windows.Forms.Button
    Friend WithEvents nudNumberOfLicences As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblNumberOfLicences As System.Windows.Forms.Label
    Friend WithEvents txtPhone As System.Windows.Forms.TextBox
    Friend WithEvents lblPhone As System.Windows.Forms.Label
    Friend WithEvents txtEmail As System.Windows.Forms.TextBox
    Friend WithEvents lblEmail As System.Windows.Forms.Label
    Friend WithEvents txtCompanyName As System.Windows.Forms.TextBox
    Friend WithEvents lblCompanyName As System.Windows.Forms.Label
    Friend WithEvents txtContactName As System.Windows.Forms.TextBox
    Friend WithEvents lblContactName As System.Windows.Forms.Label
    Friend WithEvents cmdImportOfflineLicenceBrowse As System.Windows.Forms.Button
    Friend WithEvents rbtImportLicenceFile As System.Windows.Forms.RadioButton
    Friend WithEvents rbtLicenceKey As System.Windows.Forms.RadioButton
    Friend WithEvents rbtGetTrialLicence As System.Windows.Forms.RadioButton
    Friend WithEvents grpExtistingLicenceKey As System.Windows.Forms.GroupBox
    Friend WithEvents lblExistingLicenceKey As System.Windows.Forms.Label
    Friend WithEvents txtExistingLicenceKey As System.Windows.Forms.TextBox
    Friend WithEvents gbpCurrentLicenceInformation As System.Windows.Forms.GroupBox
    Friend WithEvents txtNumberOfUsers As System.Windows.Forms.TextBox
    Friend WithEvents txtLicenceKey As System.Windows.Forms.TextBox
    Friend WithEvents lblNumberOfUsers As System.Windows.Forms.Label
    Friend WithEvents txtExpiryDate As System.Windows.Forms.TextBox
    Friend WithEvents lblExpiryDate As System.Windows.Forms.Label
    Friend WithEvents txtLicenceCompany As System.Windows.Forms.TextBox
    Friend WithEvents lblLicenceKey As System.Windows.Forms.Label
    Friend WithEvents lblLicenceCompany As System.Windows.Forms.Label
    Friend WithEvents rbtGetFreeLicence As System.Windows.Forms.RadioButton
    Friend WithEvents lblProduct As System.Windows.Forms.Label
    Friend WithEvents cmbProduct As System.Windows.Forms.ComboBox
    Friend WithEvents lblInternetConnection As Label
    Friend WithEvents chkPsmLicence As CheckBox
    Friend WithEvents chkMfaLicence As CheckBox
    Friend WithEvents gbpAvailableProducts As GroupBox
    Friend WithEvents lblPage7Text As Label
End Class
