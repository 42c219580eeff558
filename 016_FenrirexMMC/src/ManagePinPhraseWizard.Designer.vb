<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ManagePinPhraseWizard
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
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
    Friend WithEvents picMainMenu As System.Windows.Forms.PictureBox
    Friend WithEvents panPage7 As System.Windows.Forms.Panel
    Friend WithEvents lblPage7Text As System.Windows.Forms.Label
    Friend WithEvents panPage9 As System.Windows.Forms.Panel
    Friend WithEvents lblPage9Text As System.Windows.Forms.Label
    Friend WithEvents panPage8 As System.Windows.Forms.Panel
    Friend WithEvents lblPage6Text As System.Windows.Forms.Label
    Friend WithEvents lblPage5Text As System.Windows.Forms.Label
    Friend WithEvents lblPage4Text As System.Windows.Forms.Label
    Friend WithEvents lblPage2Text As System.Windows.Forms.Label
    Friend WithEvents lblPage3Text As System.Windows.Forms.Label
    Friend WithEvents rbtAutoGenerate As System.Windows.Forms.RadioButton
    Friend WithEvents rbtManualSpecified As System.Windows.Forms.RadioButton
    Friend WithEvents rbtPrintUserDetails As System.Windows.Forms.RadioButton
    Friend WithEvents rbtEmailUserDetails As System.Windows.Forms.RadioButton
    Friend WithEvents txtEmailAddress As System.Windows.Forms.TextBox
    Friend WithEvents pdlPrintSelection As System.Windows.Forms.PrintDialog
    Friend WithEvents grbEmail As System.Windows.Forms.GroupBox
    Friend WithEvents lblUserEmailAddress As System.Windows.Forms.Label
    Friend WithEvents chkRequire2FA As System.Windows.Forms.CheckBox
    Friend WithEvents chkUserMustChangeAnswers As System.Windows.Forms.CheckBox
    Friend WithEvents chkPinPhraseEnabled As System.Windows.Forms.CheckBox
    Friend WithEvents lblHTMLTemplatePath As System.Windows.Forms.Label
    Friend WithEvents txtHTMLTemplatePath As System.Windows.Forms.TextBox
    Friend WithEvents ofdHTMLTemplate As System.Windows.Forms.OpenFileDialog
    Friend WithEvents cmdBrowseTemplate As System.Windows.Forms.Button
    Friend WithEvents webLetterBrowser As System.Windows.Forms.WebBrowser
    Friend WithEvents chkEnable2FA As System.Windows.Forms.CheckBox
    Friend WithEvents rbtNoUserDetails As System.Windows.Forms.RadioButton
    Friend WithEvents lblPrintEmailStatus As System.Windows.Forms.Label
    Friend WithEvents errProvider As System.Windows.Forms.ErrorProvider
    Friend WithEvents lblDeliveryMethod As Label
    Friend WithEvents cmbDelivery As ComboBox
    Friend WithEvents lblDays As Label
    Friend WithEvents lblQueueType As Label
    Friend WithEvents cmbQueueType As ComboBox
    Friend WithEvents nudTokenLifespan As NumericUpDown
    Friend WithEvents lblTokenLifespan As Label
    Friend WithEvents lblDigits As Label
    Friend WithEvents nudCodeLength As NumericUpDown
    Friend WithEvents lblCodeLength As Label
    Friend WithEvents dgvQA As DataGridView
    Friend WithEvents colQuestion As DataGridViewTextBoxColumn
    Friend WithEvents colAnswer As DataGridViewTextBoxColumn
    Friend WithEvents picBigLogo As PictureBox
    Friend WithEvents ttTip As ToolTip
    Friend WithEvents chkUseFullAnswer As CheckBox
    Friend WithEvents chkUseSecondaryEmailAddress As CheckBox
    Friend WithEvents lblPage8Text As Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ManagePinPhraseWizard))
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdNext = New System.Windows.Forms.Button()
        Me.cmdBack = New System.Windows.Forms.Button()
        Me.panPage1 = New System.Windows.Forms.Panel()
        Me.picBigLogo = New System.Windows.Forms.PictureBox()
        Me.lblPage1Text = New System.Windows.Forms.Label()
        Me.lblContinue = New System.Windows.Forms.Label()
        Me.lblWelcome = New System.Windows.Forms.Label()
        Me.picPage1 = New System.Windows.Forms.PictureBox()
        Me.gpbLineBottom = New System.Windows.Forms.GroupBox()
        Me.panPage5 = New System.Windows.Forms.Panel()
        Me.lblPage5Text = New System.Windows.Forms.Label()
        Me.chkEnable2FA = New System.Windows.Forms.CheckBox()
        Me.chkRequire2FA = New System.Windows.Forms.CheckBox()
        Me.chkUserMustChangeAnswers = New System.Windows.Forms.CheckBox()
        Me.chkPinPhraseEnabled = New System.Windows.Forms.CheckBox()
        Me.panHeader = New System.Windows.Forms.Panel()
        Me.picMainMenu = New System.Windows.Forms.PictureBox()
        Me.lblHeaderText = New System.Windows.Forms.Label()
        Me.lblHeaderHeading = New System.Windows.Forms.Label()
        Me.gpbLineTop = New System.Windows.Forms.GroupBox()
        Me.panPage6 = New System.Windows.Forms.Panel()
        Me.chkUseFullAnswer = New System.Windows.Forms.CheckBox()
        Me.lblDigits = New System.Windows.Forms.Label()
        Me.nudCodeLength = New System.Windows.Forms.NumericUpDown()
        Me.lblCodeLength = New System.Windows.Forms.Label()
        Me.lblPage6Text = New System.Windows.Forms.Label()
        Me.cmdBrowseTemplate = New System.Windows.Forms.Button()
        Me.lblHTMLTemplatePath = New System.Windows.Forms.Label()
        Me.txtHTMLTemplatePath = New System.Windows.Forms.TextBox()
        Me.panPage4 = New System.Windows.Forms.Panel()
        Me.dgvQA = New System.Windows.Forms.DataGridView()
        Me.colQuestion = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colAnswer = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.lblPage4Text = New System.Windows.Forms.Label()
        Me.panPage10 = New System.Windows.Forms.Panel()
        Me.lblPage10Text = New System.Windows.Forms.Label()
        Me.panPage11 = New System.Windows.Forms.Panel()
        Me.rtbProgress = New System.Windows.Forms.RichTextBox()
        Me.prbProgress = New System.Windows.Forms.ProgressBar()
        Me.lblPage11Text = New System.Windows.Forms.Label()
        Me.panPage2 = New System.Windows.Forms.Panel()
        Me.rbtAutoGenerate = New System.Windows.Forms.RadioButton()
        Me.rbtManualSpecified = New System.Windows.Forms.RadioButton()
        Me.lblPage2Text = New System.Windows.Forms.Label()
        Me.panPage3 = New System.Windows.Forms.Panel()
        Me.lblPrintEmailStatus = New System.Windows.Forms.Label()
        Me.rbtNoUserDetails = New System.Windows.Forms.RadioButton()
        Me.rbtEmailUserDetails = New System.Windows.Forms.RadioButton()
        Me.grbEmail = New System.Windows.Forms.GroupBox()
        Me.chkUseSecondaryEmailAddress = New System.Windows.Forms.CheckBox()
        Me.lblUserEmailAddress = New System.Windows.Forms.Label()
        Me.txtEmailAddress = New System.Windows.Forms.TextBox()
        Me.rbtPrintUserDetails = New System.Windows.Forms.RadioButton()
        Me.lblPage3Text = New System.Windows.Forms.Label()
        Me.panPage7 = New System.Windows.Forms.Panel()
        Me.lblDays = New System.Windows.Forms.Label()
        Me.lblQueueType = New System.Windows.Forms.Label()
        Me.cmbQueueType = New System.Windows.Forms.ComboBox()
        Me.nudTokenLifespan = New System.Windows.Forms.NumericUpDown()
        Me.lblTokenLifespan = New System.Windows.Forms.Label()
        Me.lblDeliveryMethod = New System.Windows.Forms.Label()
        Me.cmbDelivery = New System.Windows.Forms.ComboBox()
        Me.lblPage7Text = New System.Windows.Forms.Label()
        Me.panPage9 = New System.Windows.Forms.Panel()
        Me.lblPage9Text = New System.Windows.Forms.Label()
        Me.panPage8 = New System.Windows.Forms.Panel()
        Me.lblPage8Text = New System.Windows.Forms.Label()
        Me.pdlPrintSelection = New System.Windows.Forms.PrintDialog()
        Me.ofdHTMLTemplate = New System.Windows.Forms.OpenFileDialog()
        Me.webLetterBrowser = New System.Windows.Forms.WebBrowser()
        Me.errProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.ttTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.panPage1.SuspendLayout()
        CType(Me.picBigLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picPage1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.panPage5.SuspendLayout()
        Me.panHeader.SuspendLayout()
        CType(Me.picMainMenu, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.panPage6.SuspendLayout()
        CType(Me.nudCodeLength, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.panPage4.SuspendLayout()
        CType(Me.dgvQA, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.panPage10.SuspendLayout()
        Me.panPage11.SuspendLayout()
        Me.panPage2.SuspendLayout()
        Me.panPage3.SuspendLayout()
        Me.grbEmail.SuspendLayout()
        Me.panPage7.SuspendLayout()
        CType(Me.nudTokenLifespan, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.panPage9.SuspendLayout()
        Me.panPage8.SuspendLayout()
        CType(Me.errProvider, System.ComponentModel.ISupportInitialize).BeginInit()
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
        Me.panPage1.Controls.Add(Me.picBigLogo)
        Me.panPage1.Controls.Add(Me.lblPage1Text)
        Me.panPage1.Controls.Add(Me.lblContinue)
        Me.panPage1.Controls.Add(Me.lblWelcome)
        Me.panPage1.Controls.Add(Me.picPage1)
        Me.panPage1.Location = New System.Drawing.Point(0, 0)
        Me.panPage1.Name = "panPage1"
        Me.panPage1.Size = New System.Drawing.Size(500, 313)
        Me.panPage1.TabIndex = 12
        '
        'picBigLogo
        '
        Me.picBigLogo.BackColor = System.Drawing.SystemColors.Window
        Me.picBigLogo.ErrorImage = Nothing
        Me.picBigLogo.Image = My.Resources.Resources.PINphrase86x86
        Me.picBigLogo.InitialImage = Nothing
        Me.picBigLogo.Location = New System.Drawing.Point(396, 207)
        Me.picBigLogo.Name = "picBigLogo"
        Me.picBigLogo.Size = New System.Drawing.Size(86, 86)
        Me.picBigLogo.TabIndex = 22
        Me.picBigLogo.TabStop = False
        '
        'lblPage1Text
        '
        Me.lblPage1Text.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblPage1Text.Location = New System.Drawing.Point(176, 102)
        Me.lblPage1Text.Name = "lblPage1Text"
        Me.lblPage1Text.Size = New System.Drawing.Size(306, 160)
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
        Me.picPage1.Image = My.Resources.Resources.MMC_Wizard_Generic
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
        Me.panPage5.Controls.Add(Me.lblPage5Text)
        Me.panPage5.Location = New System.Drawing.Point(30, 801)
        Me.panPage5.Name = "panPage5"
        Me.panPage5.Size = New System.Drawing.Size(500, 253)
        Me.panPage5.TabIndex = 13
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
        'chkEnable2FA
        '
        Me.chkEnable2FA.AutoSize = True
        Me.chkEnable2FA.Location = New System.Drawing.Point(113, 115)
        Me.chkEnable2FA.Name = "chkEnable2FA"
        Me.chkEnable2FA.Size = New System.Drawing.Size(188, 17)
        Me.chkEnable2FA.TabIndex = 14
        Me.chkEnable2FA.Text = "Enable Multi-Factor Authentication"
        Me.chkEnable2FA.UseVisualStyleBackColor = True
        '
        'chkRequire2FA
        '
        Me.chkRequire2FA.AutoSize = True
        Me.chkRequire2FA.Location = New System.Drawing.Point(128, 142)
        Me.chkRequire2FA.Name = "chkRequire2FA"
        Me.chkRequire2FA.Size = New System.Drawing.Size(116, 17)
        Me.chkRequire2FA.TabIndex = 15
        Me.chkRequire2FA.Text = "Disable Deviceless"
        Me.chkRequire2FA.UseVisualStyleBackColor = True
        '
        'chkUserMustChangeAnswers
        '
        Me.chkUserMustChangeAnswers.AutoSize = True
        Me.chkUserMustChangeAnswers.Checked = True
        Me.chkUserMustChangeAnswers.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkUserMustChangeAnswers.Location = New System.Drawing.Point(113, 88)
        Me.chkUserMustChangeAnswers.Name = "chkUserMustChangeAnswers"
        Me.chkUserMustChangeAnswers.Size = New System.Drawing.Size(218, 17)
        Me.chkUserMustChangeAnswers.TabIndex = 13
        Me.chkUserMustChangeAnswers.Text = "User must change answers at next logon"
        Me.chkUserMustChangeAnswers.UseVisualStyleBackColor = True
        '
        'chkPinPhraseEnabled
        '
        Me.chkPinPhraseEnabled.AutoSize = True
        Me.chkPinPhraseEnabled.Checked = True
        Me.chkPinPhraseEnabled.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkPinPhraseEnabled.Location = New System.Drawing.Point(93, 61)
        Me.chkPinPhraseEnabled.Name = "chkPinPhraseEnabled"
        Me.chkPinPhraseEnabled.Size = New System.Drawing.Size(169, 17)
        Me.chkPinPhraseEnabled.TabIndex = 11
        Me.chkPinPhraseEnabled.Text = "Enable account for PINphrase"
        Me.chkPinPhraseEnabled.UseVisualStyleBackColor = True
        '
        'panHeader
        '
        Me.panHeader.BackColor = System.Drawing.SystemColors.Window
        Me.panHeader.Controls.Add(Me.picMainMenu)
        Me.panHeader.Controls.Add(Me.lblHeaderText)
        Me.panHeader.Controls.Add(Me.lblHeaderHeading)
        Me.panHeader.Controls.Add(Me.gpbLineTop)
        Me.panHeader.Location = New System.Drawing.Point(510, 0)
        Me.panHeader.Name = "panHeader"
        Me.panHeader.Size = New System.Drawing.Size(500, 60)
        Me.panHeader.TabIndex = 14
        '
        'picMainMenu
        '
        Me.picMainMenu.BackColor = System.Drawing.SystemColors.Window
        Me.picMainMenu.ErrorImage = Nothing
        Me.picMainMenu.Image = My.Resources.Resources.PINphrase48x48
        Me.picMainMenu.InitialImage = Nothing
        Me.picMainMenu.Location = New System.Drawing.Point(446, 6)
        Me.picMainMenu.Name = "picMainMenu"
        Me.picMainMenu.Size = New System.Drawing.Size(48, 48)
        Me.picMainMenu.TabIndex = 19
        Me.picMainMenu.TabStop = False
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
        'panPage6
        '
        Me.panPage6.BackColor = System.Drawing.SystemColors.Control
        Me.panPage6.Controls.Add(Me.chkUseFullAnswer)
        Me.panPage6.Controls.Add(Me.lblDigits)
        Me.panPage6.Controls.Add(Me.nudCodeLength)
        Me.panPage6.Controls.Add(Me.lblCodeLength)
        Me.panPage6.Controls.Add(Me.chkEnable2FA)
        Me.panPage6.Controls.Add(Me.chkPinPhraseEnabled)
        Me.panPage6.Controls.Add(Me.chkRequire2FA)
        Me.panPage6.Controls.Add(Me.chkUserMustChangeAnswers)
        Me.panPage6.Controls.Add(Me.lblPage6Text)
        Me.panPage6.Location = New System.Drawing.Point(127, 774)
        Me.panPage6.Name = "panPage6"
        Me.panPage6.Size = New System.Drawing.Size(500, 253)
        Me.panPage6.TabIndex = 14
        '
        'chkUseFullAnswer
        '
        Me.chkUseFullAnswer.AutoSize = True
        Me.chkUseFullAnswer.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkUseFullAnswer.Location = New System.Drawing.Point(113, 169)
        Me.chkUseFullAnswer.Name = "chkUseFullAnswer"
        Me.chkUseFullAnswer.Size = New System.Drawing.Size(230, 18)
        Me.chkUseFullAnswer.TabIndex = 16
        Me.chkUseFullAnswer.Text = "Use full answer instead of One Time Code"
        Me.chkUseFullAnswer.UseVisualStyleBackColor = True
        '
        'lblDigits
        '
        Me.lblDigits.AutoSize = True
        Me.lblDigits.Location = New System.Drawing.Point(270, 198)
        Me.lblDigits.Name = "lblDigits"
        Me.lblDigits.Size = New System.Drawing.Size(33, 13)
        Me.lblDigits.TabIndex = 50
        Me.lblDigits.Text = "Digits"
        '
        'nudCodeLength
        '
        Me.nudCodeLength.Location = New System.Drawing.Point(213, 196)
        Me.nudCodeLength.Name = "nudCodeLength"
        Me.nudCodeLength.Size = New System.Drawing.Size(56, 20)
        Me.nudCodeLength.TabIndex = 17
        Me.nudCodeLength.Value = New Decimal(New Integer() {3, 0, 0, 0})
        '
        'lblCodeLength
        '
        Me.lblCodeLength.AutoSize = True
        Me.lblCodeLength.Location = New System.Drawing.Point(128, 198)
        Me.lblCodeLength.Name = "lblCodeLength"
        Me.lblCodeLength.Size = New System.Drawing.Size(68, 13)
        Me.lblCodeLength.TabIndex = 48
        Me.lblCodeLength.Text = "OTP Length:"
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
        'cmdBrowseTemplate
        '
        Me.cmdBrowseTemplate.Location = New System.Drawing.Point(366, 145)
        Me.cmdBrowseTemplate.Name = "cmdBrowseTemplate"
        Me.cmdBrowseTemplate.Size = New System.Drawing.Size(75, 23)
        Me.cmdBrowseTemplate.TabIndex = 14
        Me.cmdBrowseTemplate.Text = "&Browse..."
        Me.cmdBrowseTemplate.UseVisualStyleBackColor = True
        '
        'lblHTMLTemplatePath
        '
        Me.lblHTMLTemplatePath.AutoSize = True
        Me.lblHTMLTemplatePath.Location = New System.Drawing.Point(60, 103)
        Me.lblHTMLTemplatePath.Name = "lblHTMLTemplatePath"
        Me.lblHTMLTemplatePath.Size = New System.Drawing.Size(112, 13)
        Me.lblHTMLTemplatePath.TabIndex = 13
        Me.lblHTMLTemplatePath.Text = "HTML Template Path:"
        '
        'txtHTMLTemplatePath
        '
        Me.txtHTMLTemplatePath.Location = New System.Drawing.Point(63, 119)
        Me.txtHTMLTemplatePath.Name = "txtHTMLTemplatePath"
        Me.txtHTMLTemplatePath.Size = New System.Drawing.Size(378, 20)
        Me.txtHTMLTemplatePath.TabIndex = 12
        '
        'panPage4
        '
        Me.panPage4.BackColor = System.Drawing.SystemColors.Control
        Me.panPage4.Controls.Add(Me.dgvQA)
        Me.panPage4.Controls.Add(Me.lblPage4Text)
        Me.panPage4.Location = New System.Drawing.Point(510, 362)
        Me.panPage4.Name = "panPage4"
        Me.panPage4.Size = New System.Drawing.Size(500, 253)
        Me.panPage4.TabIndex = 15
        '
        'dgvQA
        '
        Me.dgvQA.AllowUserToAddRows = False
        Me.dgvQA.AllowUserToDeleteRows = False
        Me.dgvQA.AllowUserToResizeRows = False
        Me.dgvQA.BackgroundColor = System.Drawing.SystemColors.Control
        Me.dgvQA.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgvQA.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colQuestion, Me.colAnswer})
        Me.dgvQA.Location = New System.Drawing.Point(15, 55)
        Me.dgvQA.MultiSelect = False
        Me.dgvQA.Name = "dgvQA"
        Me.dgvQA.RowHeadersVisible = False
        Me.dgvQA.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.dgvQA.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvQA.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.dgvQA.Size = New System.Drawing.Size(470, 179)
        Me.dgvQA.TabIndex = 8
        '
        'colQuestion
        '
        Me.colQuestion.HeaderText = "Question: What is..."
        Me.colQuestion.Name = "colQuestion"
        Me.colQuestion.ReadOnly = True
        Me.colQuestion.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.colQuestion.Width = 250
        '
        'colAnswer
        '
        Me.colAnswer.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colAnswer.HeaderText = "Answer:"
        Me.colAnswer.MaxInputLength = 200
        Me.colAnswer.Name = "colAnswer"
        Me.colAnswer.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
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
        Me.panPage2.Controls.Add(Me.rbtAutoGenerate)
        Me.panPage2.Controls.Add(Me.rbtManualSpecified)
        Me.panPage2.Controls.Add(Me.lblPage2Text)
        Me.panPage2.Location = New System.Drawing.Point(510, 62)
        Me.panPage2.Name = "panPage2"
        Me.panPage2.Size = New System.Drawing.Size(500, 253)
        Me.panPage2.TabIndex = 16
        '
        'rbtAutoGenerate
        '
        Me.rbtAutoGenerate.AutoSize = True
        Me.rbtAutoGenerate.Location = New System.Drawing.Point(110, 114)
        Me.rbtAutoGenerate.Name = "rbtAutoGenerate"
        Me.rbtAutoGenerate.Size = New System.Drawing.Size(223, 17)
        Me.rbtAutoGenerate.TabIndex = 9
        Me.rbtAutoGenerate.Text = "&Automatically Generate Codeword Answer"
        Me.rbtAutoGenerate.UseVisualStyleBackColor = True
        '
        'rbtManualSpecified
        '
        Me.rbtManualSpecified.AutoSize = True
        Me.rbtManualSpecified.Checked = True
        Me.rbtManualSpecified.Location = New System.Drawing.Point(110, 89)
        Me.rbtManualSpecified.Name = "rbtManualSpecified"
        Me.rbtManualSpecified.Size = New System.Drawing.Size(157, 17)
        Me.rbtManualSpecified.TabIndex = 8
        Me.rbtManualSpecified.TabStop = True
        Me.rbtManualSpecified.Text = "&Manually Specified Answers"
        Me.rbtManualSpecified.UseVisualStyleBackColor = True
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
        Me.panPage3.Controls.Add(Me.lblPrintEmailStatus)
        Me.panPage3.Controls.Add(Me.rbtNoUserDetails)
        Me.panPage3.Controls.Add(Me.rbtEmailUserDetails)
        Me.panPage3.Controls.Add(Me.grbEmail)
        Me.panPage3.Controls.Add(Me.rbtPrintUserDetails)
        Me.panPage3.Controls.Add(Me.lblPage3Text)
        Me.panPage3.Location = New System.Drawing.Point(0, 362)
        Me.panPage3.Name = "panPage3"
        Me.panPage3.Size = New System.Drawing.Size(500, 253)
        Me.panPage3.TabIndex = 17
        '
        'lblPrintEmailStatus
        '
        Me.lblPrintEmailStatus.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblPrintEmailStatus.Location = New System.Drawing.Point(27, 55)
        Me.lblPrintEmailStatus.Name = "lblPrintEmailStatus"
        Me.lblPrintEmailStatus.Size = New System.Drawing.Size(440, 23)
        Me.lblPrintEmailStatus.TabIndex = 13
        '
        'rbtNoUserDetails
        '
        Me.rbtNoUserDetails.AutoSize = True
        Me.rbtNoUserDetails.Location = New System.Drawing.Point(110, 89)
        Me.rbtNoUserDetails.Name = "rbtNoUserDetails"
        Me.rbtNoUserDetails.Size = New System.Drawing.Size(192, 17)
        Me.rbtNoUserDetails.TabIndex = 6
        Me.rbtNoUserDetails.Text = "&Don't output PINphrase user details"
        Me.rbtNoUserDetails.UseVisualStyleBackColor = True
        '
        'rbtEmailUserDetails
        '
        Me.rbtEmailUserDetails.AutoSize = True
        Me.rbtEmailUserDetails.Location = New System.Drawing.Point(110, 139)
        Me.rbtEmailUserDetails.Name = "rbtEmailUserDetails"
        Me.rbtEmailUserDetails.Size = New System.Drawing.Size(159, 17)
        Me.rbtEmailUserDetails.TabIndex = 8
        Me.rbtEmailUserDetails.Text = "&Email PINphrase user details"
        Me.rbtEmailUserDetails.UseVisualStyleBackColor = True
        '
        'grbEmail
        '
        Me.grbEmail.Controls.Add(Me.chkUseSecondaryEmailAddress)
        Me.grbEmail.Controls.Add(Me.lblUserEmailAddress)
        Me.grbEmail.Controls.Add(Me.txtEmailAddress)
        Me.grbEmail.Location = New System.Drawing.Point(92, 141)
        Me.grbEmail.Name = "grbEmail"
        Me.grbEmail.Size = New System.Drawing.Size(317, 100)
        Me.grbEmail.TabIndex = 9
        Me.grbEmail.TabStop = False
        '
        'chkUseSecondaryEmailAddress
        '
        Me.chkUseSecondaryEmailAddress.AutoSize = True
        Me.chkUseSecondaryEmailAddress.Location = New System.Drawing.Point(19, 71)
        Me.chkUseSecondaryEmailAddress.Name = "chkUseSecondaryEmailAddress"
        Me.chkUseSecondaryEmailAddress.Size = New System.Drawing.Size(221, 17)
        Me.chkUseSecondaryEmailAddress.TabIndex = 12
        Me.chkUseSecondaryEmailAddress.Text = "Use Secondary Email Address if available"
        Me.chkUseSecondaryEmailAddress.UseVisualStyleBackColor = True
        '
        'lblUserEmailAddress
        '
        Me.lblUserEmailAddress.AutoSize = True
        Me.lblUserEmailAddress.Location = New System.Drawing.Point(16, 25)
        Me.lblUserEmailAddress.Name = "lblUserEmailAddress"
        Me.lblUserEmailAddress.Size = New System.Drawing.Size(127, 13)
        Me.lblUserEmailAddress.TabIndex = 11
        Me.lblUserEmailAddress.Text = "Send to Email Addresses:"
        '
        'txtEmailAddress
        '
        Me.txtEmailAddress.Location = New System.Drawing.Point(19, 41)
        Me.txtEmailAddress.Name = "txtEmailAddress"
        Me.txtEmailAddress.Size = New System.Drawing.Size(278, 20)
        Me.txtEmailAddress.TabIndex = 10
        Me.ttTip.SetToolTip(Me.txtEmailAddress, "Separate multiple email addresses with a semicolon")
        '
        'rbtPrintUserDetails
        '
        Me.rbtPrintUserDetails.AutoSize = True
        Me.rbtPrintUserDetails.Location = New System.Drawing.Point(110, 114)
        Me.rbtPrintUserDetails.Name = "rbtPrintUserDetails"
        Me.rbtPrintUserDetails.Size = New System.Drawing.Size(155, 17)
        Me.rbtPrintUserDetails.TabIndex = 7
        Me.rbtPrintUserDetails.Text = "&Print PINphrase user details"
        Me.rbtPrintUserDetails.UseVisualStyleBackColor = True
        '
        'lblPage3Text
        '
        Me.lblPage3Text.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblPage3Text.Location = New System.Drawing.Point(27, 20)
        Me.lblPage3Text.Name = "lblPage3Text"
        Me.lblPage3Text.Size = New System.Drawing.Size(440, 33)
        Me.lblPage3Text.TabIndex = 7
        Me.lblPage3Text.Text = "Page3Text"
        '
        'panPage7
        '
        Me.panPage7.BackColor = System.Drawing.SystemColors.Control
        Me.panPage7.Controls.Add(Me.lblDays)
        Me.panPage7.Controls.Add(Me.lblQueueType)
        Me.panPage7.Controls.Add(Me.cmbQueueType)
        Me.panPage7.Controls.Add(Me.nudTokenLifespan)
        Me.panPage7.Controls.Add(Me.lblTokenLifespan)
        Me.panPage7.Controls.Add(Me.lblDeliveryMethod)
        Me.panPage7.Controls.Add(Me.cmbDelivery)
        Me.panPage7.Controls.Add(Me.lblPage7Text)
        Me.panPage7.Location = New System.Drawing.Point(192, 741)
        Me.panPage7.Name = "panPage7"
        Me.panPage7.Size = New System.Drawing.Size(500, 253)
        Me.panPage7.TabIndex = 39
        '
        'lblDays
        '
        Me.lblDays.AutoSize = True
        Me.lblDays.Location = New System.Drawing.Point(248, 151)
        Me.lblDays.Name = "lblDays"
        Me.lblDays.Size = New System.Drawing.Size(31, 13)
        Me.lblDays.TabIndex = 64
        Me.lblDays.Text = "Days"
        '
        'lblQueueType
        '
        Me.lblQueueType.AutoSize = True
        Me.lblQueueType.Location = New System.Drawing.Point(88, 120)
        Me.lblQueueType.Name = "lblQueueType"
        Me.lblQueueType.Size = New System.Drawing.Size(69, 13)
        Me.lblQueueType.TabIndex = 63
        Me.lblQueueType.Text = "Queue Type:"
        '
        'cmbQueueType
        '
        Me.cmbQueueType.FormattingEnabled = True
        Me.cmbQueueType.Items.AddRange(New Object() {"Real-Time", "Pre-Send"})
        Me.cmbQueueType.Location = New System.Drawing.Point(191, 117)
        Me.cmbQueueType.Name = "cmbQueueType"
        Me.cmbQueueType.Size = New System.Drawing.Size(222, 21)
        Me.cmbQueueType.TabIndex = 60
        '
        'nudTokenLifespan
        '
        Me.nudTokenLifespan.Location = New System.Drawing.Point(191, 149)
        Me.nudTokenLifespan.Maximum = New Decimal(New Integer() {90, 0, 0, 0})
        Me.nudTokenLifespan.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudTokenLifespan.Name = "nudTokenLifespan"
        Me.nudTokenLifespan.Size = New System.Drawing.Size(56, 20)
        Me.nudTokenLifespan.TabIndex = 61
        Me.nudTokenLifespan.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'lblTokenLifespan
        '
        Me.lblTokenLifespan.AutoSize = True
        Me.lblTokenLifespan.Location = New System.Drawing.Point(88, 151)
        Me.lblTokenLifespan.Name = "lblTokenLifespan"
        Me.lblTokenLifespan.Size = New System.Drawing.Size(84, 13)
        Me.lblTokenLifespan.TabIndex = 62
        Me.lblTokenLifespan.Text = "Token Lifespan:"
        '
        'lblDeliveryMethod
        '
        Me.lblDeliveryMethod.AutoSize = True
        Me.lblDeliveryMethod.Location = New System.Drawing.Point(88, 89)
        Me.lblDeliveryMethod.Name = "lblDeliveryMethod"
        Me.lblDeliveryMethod.Size = New System.Drawing.Size(87, 13)
        Me.lblDeliveryMethod.TabIndex = 28
        Me.lblDeliveryMethod.Text = "Delivery Method:"
        '
        'cmbDelivery
        '
        Me.cmbDelivery.FormattingEnabled = True
        Me.cmbDelivery.Items.AddRange(New Object() {"No delivery", "SMS / Text", "Email"})
        Me.cmbDelivery.Location = New System.Drawing.Point(191, 86)
        Me.cmbDelivery.Name = "cmbDelivery"
        Me.cmbDelivery.Size = New System.Drawing.Size(222, 21)
        Me.cmbDelivery.TabIndex = 29
        '
        'lblPage7Text
        '
        Me.lblPage7Text.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblPage7Text.Location = New System.Drawing.Point(27, 20)
        Me.lblPage7Text.Name = "lblPage7Text"
        Me.lblPage7Text.Size = New System.Drawing.Size(440, 60)
        Me.lblPage7Text.TabIndex = 5
        Me.lblPage7Text.Text = "Page7Text"
        '
        'panPage9
        '
        Me.panPage9.BackColor = System.Drawing.SystemColors.Control
        Me.panPage9.Controls.Add(Me.lblPage9Text)
        Me.panPage9.Location = New System.Drawing.Point(342, 658)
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
        'panPage8
        '
        Me.panPage8.BackColor = System.Drawing.SystemColors.Control
        Me.panPage8.Controls.Add(Me.cmdBrowseTemplate)
        Me.panPage8.Controls.Add(Me.lblPage8Text)
        Me.panPage8.Controls.Add(Me.lblHTMLTemplatePath)
        Me.panPage8.Controls.Add(Me.txtHTMLTemplatePath)
        Me.panPage8.Location = New System.Drawing.Point(284, 698)
        Me.panPage8.Name = "panPage8"
        Me.panPage8.Size = New System.Drawing.Size(500, 253)
        Me.panPage8.TabIndex = 105
        '
        'lblPage8Text
        '
        Me.lblPage8Text.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblPage8Text.Location = New System.Drawing.Point(27, 20)
        Me.lblPage8Text.Name = "lblPage8Text"
        Me.lblPage8Text.Size = New System.Drawing.Size(440, 60)
        Me.lblPage8Text.TabIndex = 7
        Me.lblPage8Text.Text = "Page8Text"
        '
        'pdlPrintSelection
        '
        Me.pdlPrintSelection.UseEXDialog = True
        '
        'ofdHTMLTemplate
        '
        Me.ofdHTMLTemplate.DefaultExt = "html"
        Me.ofdHTMLTemplate.Filter = "HTML files (*.html)|*.html|All files (*.*)|*.*"
        Me.ofdHTMLTemplate.Title = "Open HTML Template"
        '
        'webLetterBrowser
        '
        Me.webLetterBrowser.Location = New System.Drawing.Point(775, 942)
        Me.webLetterBrowser.MinimumSize = New System.Drawing.Size(20, 20)
        Me.webLetterBrowser.Name = "webLetterBrowser"
        Me.webLetterBrowser.Size = New System.Drawing.Size(250, 250)
        Me.webLetterBrowser.TabIndex = 106
        '
        'errProvider
        '
        Me.errProvider.ContainerControl = Me
        '
        'ttTip
        '
        Me.ttTip.IsBalloon = True
        Me.ttTip.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.ttTip.ToolTipTitle = "Tip"
        '
        'ManagePinPhraseWizard
        '
        Me.AcceptButton = Me.cmdNext
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(1051, 1024)
        Me.Controls.Add(Me.panPage6)
        Me.Controls.Add(Me.panPage7)
        Me.Controls.Add(Me.panPage8)
        Me.Controls.Add(Me.panPage5)
        Me.Controls.Add(Me.panPage9)
        Me.Controls.Add(Me.panPage10)
        Me.Controls.Add(Me.webLetterBrowser)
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
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ManagePinPhraseWizard"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Wizard"
        Me.TopMost = True
        Me.panPage1.ResumeLayout(False)
        Me.panPage1.PerformLayout()
        CType(Me.picBigLogo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picPage1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.panPage5.ResumeLayout(False)
        Me.panHeader.ResumeLayout(False)
        CType(Me.picMainMenu, System.ComponentModel.ISupportInitialize).EndInit()
        Me.panPage6.ResumeLayout(False)
        Me.panPage6.PerformLayout()
        CType(Me.nudCodeLength, System.ComponentModel.ISupportInitialize).EndInit()
        Me.panPage4.ResumeLayout(False)
        CType(Me.dgvQA, System.ComponentModel.ISupportInitialize).EndInit()
        Me.panPage10.ResumeLayout(False)
        Me.panPage11.ResumeLayout(False)
        Me.panPage2.ResumeLayout(False)
        Me.panPage2.PerformLayout()
        Me.panPage3.ResumeLayout(False)
        Me.panPage3.PerformLayout()
        Me.grbEmail.ResumeLayout(False)
        Me.grbEmail.PerformLayout()
        Me.panPage7.ResumeLayout(False)
        Me.panPage7.PerformLayout()
        CType(Me.nudTokenLifespan, System.ComponentModel.ISupportInitialize).EndInit()
        Me.panPage9.ResumeLayout(False)
        Me.panPage8.ResumeLayout(False)
        Me.panPage8.PerformLayout()
        CType(Me.errProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
