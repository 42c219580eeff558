<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CertificateWizard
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

    'NOTE: The following procedure is required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CertificateWizard))
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdNext = New System.Windows.Forms.Button()
        Me.cmdBack = New System.Windows.Forms.Button()
        Me.panPage1 = New System.Windows.Forms.Panel()
        Me.lblPage1Text = New System.Windows.Forms.Label()
        Me.lblContinue = New System.Windows.Forms.Label()
        Me.lblWelcome = New System.Windows.Forms.Label()
        Me.picPage1 = New System.Windows.Forms.PictureBox()
        Me.gpbLineBottom = New System.Windows.Forms.GroupBox()
        Me.panPage5 = New System.Windows.Forms.Panel()
        Me.lblPage5Text = New System.Windows.Forms.Label()
        Me.panHeader = New System.Windows.Forms.Panel()
        Me.lblHeaderText = New System.Windows.Forms.Label()
        Me.lblHeaderHeading = New System.Windows.Forms.Label()
        Me.gpbLineTop = New System.Windows.Forms.GroupBox()
        Me.panContactIcon = New System.Windows.Forms.Panel()
        Me.panPage6 = New System.Windows.Forms.Panel()
        Me.lblPage6Text = New System.Windows.Forms.Label()
        Me.panPage4 = New System.Windows.Forms.Panel()
        Me.chkIAcknowledge = New System.Windows.Forms.CheckBox()
        Me.lblPage4Text = New System.Windows.Forms.Label()
        Me.panPage10 = New System.Windows.Forms.Panel()
        Me.lblPage10Text = New System.Windows.Forms.Label()
        Me.panPage11 = New System.Windows.Forms.Panel()
        Me.rtbProgress = New System.Windows.Forms.RichTextBox()
        Me.prbProgress = New System.Windows.Forms.ProgressBar()
        Me.lblPage11Text = New System.Windows.Forms.Label()
        Me.panPage2 = New System.Windows.Forms.Panel()
        Me.grpExistingFenrirexServerCert = New System.Windows.Forms.GroupBox()
        Me.llbCertInfoOld = New System.Windows.Forms.LinkLabel()
        Me.txtFriendlyNameOld = New System.Windows.Forms.TextBox()
        Me.txtPrivateKeyOld = New System.Windows.Forms.TextBox()
        Me.lblPrivateKeyOld = New System.Windows.Forms.Label()
        Me.txtThumbprintOld = New System.Windows.Forms.TextBox()
        Me.lblThumbprintOld = New System.Windows.Forms.Label()
        Me.txtSubjectNameOld = New System.Windows.Forms.TextBox()
        Me.lblFriendlyNameOld = New System.Windows.Forms.Label()
        Me.lblSubjectNameOld = New System.Windows.Forms.Label()
        Me.lblPage2Text = New System.Windows.Forms.Label()
        Me.panPage3 = New System.Windows.Forms.Panel()
        Me.grpFenrirexServerCert = New System.Windows.Forms.GroupBox()
        Me.txtFriendlyName = New System.Windows.Forms.TextBox()
        Me.txtPrivateKey = New System.Windows.Forms.TextBox()
        Me.lblPrivateKey = New System.Windows.Forms.Label()
        Me.txtThumbprint = New System.Windows.Forms.TextBox()
        Me.lblThumbprint = New System.Windows.Forms.Label()
        Me.txtSubjectName = New System.Windows.Forms.TextBox()
        Me.lblFriendlyName = New System.Windows.Forms.Label()
        Me.lblSubjectName = New System.Windows.Forms.Label()
        Me.cmdSelect = New System.Windows.Forms.Button()
        Me.lblPage3Text = New System.Windows.Forms.Label()
        Me.panPage8 = New System.Windows.Forms.Panel()
        Me.lblPage8Text = New System.Windows.Forms.Label()
        Me.panPage9 = New System.Windows.Forms.Panel()
        Me.lblPage9Text = New System.Windows.Forms.Label()
        Me.panPage7 = New System.Windows.Forms.Panel()
        Me.lblPage7Text = New System.Windows.Forms.Label()
        Me.erpProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.ofdImportLicenceFile = New System.Windows.Forms.OpenFileDialog()
        Me.panPage1.SuspendLayout()
        CType(Me.picPage1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.panPage5.SuspendLayout()
        Me.panHeader.SuspendLayout()
        Me.panPage6.SuspendLayout()
        Me.panPage4.SuspendLayout()
        Me.panPage10.SuspendLayout()
        Me.panPage11.SuspendLayout()
        Me.panPage2.SuspendLayout()
        Me.grpExistingFenrirexServerCert.SuspendLayout()
        Me.panPage3.SuspendLayout()
        Me.grpFenrirexServerCert.SuspendLayout()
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
        Me.panPage1.Controls.Add(Me.lblPage1Text)
        Me.panPage1.Controls.Add(Me.lblContinue)
        Me.panPage1.Controls.Add(Me.lblWelcome)
        Me.panPage1.Controls.Add(Me.picPage1)
        Me.panPage1.Location = New System.Drawing.Point(0, 0)
        Me.panPage1.Name = "panPage1"
        Me.panPage1.Size = New System.Drawing.Size(500, 313)
        Me.panPage1.TabIndex = 12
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
        Me.picPage1.Image = My.Resources.Resources.MMC_Wizard_Certificate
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
        Me.panPage5.Location = New System.Drawing.Point(30, 676)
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
        Me.panPage4.Controls.Add(Me.chkIAcknowledge)
        Me.panPage4.Controls.Add(Me.lblPage4Text)
        Me.panPage4.Location = New System.Drawing.Point(510, 362)
        Me.panPage4.Name = "panPage4"
        Me.panPage4.Size = New System.Drawing.Size(500, 253)
        Me.panPage4.TabIndex = 15
        '
        'chkIAcknowledge
        '
        Me.chkIAcknowledge.AutoSize = True
        Me.chkIAcknowledge.Location = New System.Drawing.Point(30, 214)
        Me.chkIAcknowledge.Name = "chkIAcknowledge"
        Me.chkIAcknowledge.Size = New System.Drawing.Size(97, 17)
        Me.chkIAcknowledge.TabIndex = 8
        Me.chkIAcknowledge.Text = "I Acknowledge"
        Me.chkIAcknowledge.UseVisualStyleBackColor = True
        '
        'lblPage4Text
        '
        Me.lblPage4Text.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblPage4Text.Location = New System.Drawing.Point(27, 20)
        Me.lblPage4Text.Name = "lblPage4Text"
        Me.lblPage4Text.Size = New System.Drawing.Size(440, 191)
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
        Me.panPage2.Controls.Add(Me.grpExistingFenrirexServerCert)
        Me.panPage2.Controls.Add(Me.lblPage2Text)
        Me.panPage2.Location = New System.Drawing.Point(510, 62)
        Me.panPage2.Name = "panPage2"
        Me.panPage2.Size = New System.Drawing.Size(500, 253)
        Me.panPage2.TabIndex = 16
        '
        'grpExistingFenrirexServerCert
        '
        Me.grpExistingFenrirexServerCert.Controls.Add(Me.llbCertInfoOld)
        Me.grpExistingFenrirexServerCert.Controls.Add(Me.txtFriendlyNameOld)
        Me.grpExistingFenrirexServerCert.Controls.Add(Me.txtPrivateKeyOld)
        Me.grpExistingFenrirexServerCert.Controls.Add(Me.lblPrivateKeyOld)
        Me.grpExistingFenrirexServerCert.Controls.Add(Me.txtThumbprintOld)
        Me.grpExistingFenrirexServerCert.Controls.Add(Me.lblThumbprintOld)
        Me.grpExistingFenrirexServerCert.Controls.Add(Me.txtSubjectNameOld)
        Me.grpExistingFenrirexServerCert.Controls.Add(Me.lblFriendlyNameOld)
        Me.grpExistingFenrirexServerCert.Controls.Add(Me.lblSubjectNameOld)
        Me.grpExistingFenrirexServerCert.Location = New System.Drawing.Point(55, 68)
        Me.grpExistingFenrirexServerCert.Name = "grpExistingFenrirexServerCert"
        Me.grpExistingFenrirexServerCert.Size = New System.Drawing.Size(389, 154)
        Me.grpExistingFenrirexServerCert.TabIndex = 21
        Me.grpExistingFenrirexServerCert.TabStop = False
        Me.grpExistingFenrirexServerCert.Text = "Existing Fenrirex Server Certificate:"
        '
        'llbCertInfoOld
        '
        Me.llbCertInfoOld.AutoSize = True
        Me.llbCertInfoOld.Location = New System.Drawing.Point(16, 125)
        Me.llbCertInfoOld.Name = "llbCertInfoOld"
        Me.llbCertInfoOld.Size = New System.Drawing.Size(109, 13)
        Me.llbCertInfoOld.TabIndex = 15
        Me.llbCertInfoOld.TabStop = True
        Me.llbCertInfoOld.Text = "Certificate Information"
        '
        'txtFriendlyNameOld
        '
        Me.txtFriendlyNameOld.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtFriendlyNameOld.CausesValidation = False
        Me.txtFriendlyNameOld.Location = New System.Drawing.Point(100, 29)
        Me.txtFriendlyNameOld.Name = "txtFriendlyNameOld"
        Me.txtFriendlyNameOld.ReadOnly = True
        Me.txtFriendlyNameOld.Size = New System.Drawing.Size(283, 13)
        Me.txtFriendlyNameOld.TabIndex = 11
        Me.txtFriendlyNameOld.TabStop = False
        Me.txtFriendlyNameOld.Text = "txtFriendlyNameOld"
        '
        'txtPrivateKeyOld
        '
        Me.txtPrivateKeyOld.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtPrivateKeyOld.CausesValidation = False
        Me.txtPrivateKeyOld.Cursor = System.Windows.Forms.Cursors.Default
        Me.txtPrivateKeyOld.Location = New System.Drawing.Point(100, 101)
        Me.txtPrivateKeyOld.Name = "txtPrivateKeyOld"
        Me.txtPrivateKeyOld.ReadOnly = True
        Me.txtPrivateKeyOld.Size = New System.Drawing.Size(283, 13)
        Me.txtPrivateKeyOld.TabIndex = 14
        Me.txtPrivateKeyOld.TabStop = False
        Me.txtPrivateKeyOld.Text = "txtPrivateKeyOld"
        '
        'lblPrivateKeyOld
        '
        Me.lblPrivateKeyOld.AutoSize = True
        Me.lblPrivateKeyOld.Location = New System.Drawing.Point(16, 101)
        Me.lblPrivateKeyOld.Name = "lblPrivateKeyOld"
        Me.lblPrivateKeyOld.Size = New System.Drawing.Size(64, 13)
        Me.lblPrivateKeyOld.TabIndex = 52
        Me.lblPrivateKeyOld.Text = "Private Key:"
        '
        'txtThumbprintOld
        '
        Me.txtThumbprintOld.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtThumbprintOld.CausesValidation = False
        Me.txtThumbprintOld.Cursor = System.Windows.Forms.Cursors.Default
        Me.txtThumbprintOld.Location = New System.Drawing.Point(100, 77)
        Me.txtThumbprintOld.Name = "txtThumbprintOld"
        Me.txtThumbprintOld.ReadOnly = True
        Me.txtThumbprintOld.Size = New System.Drawing.Size(283, 13)
        Me.txtThumbprintOld.TabIndex = 13
        Me.txtThumbprintOld.TabStop = False
        Me.txtThumbprintOld.Text = "txtThumbprintOld"
        '
        'lblThumbprintOld
        '
        Me.lblThumbprintOld.AutoSize = True
        Me.lblThumbprintOld.Location = New System.Drawing.Point(16, 77)
        Me.lblThumbprintOld.Name = "lblThumbprintOld"
        Me.lblThumbprintOld.Size = New System.Drawing.Size(63, 13)
        Me.lblThumbprintOld.TabIndex = 50
        Me.lblThumbprintOld.Text = "Thumbprint:"
        '
        'txtSubjectNameOld
        '
        Me.txtSubjectNameOld.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtSubjectNameOld.CausesValidation = False
        Me.txtSubjectNameOld.Cursor = System.Windows.Forms.Cursors.Default
        Me.txtSubjectNameOld.Location = New System.Drawing.Point(100, 53)
        Me.txtSubjectNameOld.Name = "txtSubjectNameOld"
        Me.txtSubjectNameOld.ReadOnly = True
        Me.txtSubjectNameOld.Size = New System.Drawing.Size(283, 13)
        Me.txtSubjectNameOld.TabIndex = 12
        Me.txtSubjectNameOld.TabStop = False
        Me.txtSubjectNameOld.Text = "txtSubjectNameOld"
        '
        'lblFriendlyNameOld
        '
        Me.lblFriendlyNameOld.AutoSize = True
        Me.lblFriendlyNameOld.Location = New System.Drawing.Point(16, 29)
        Me.lblFriendlyNameOld.Name = "lblFriendlyNameOld"
        Me.lblFriendlyNameOld.Size = New System.Drawing.Size(77, 13)
        Me.lblFriendlyNameOld.TabIndex = 48
        Me.lblFriendlyNameOld.Text = "Friendly Name:"
        '
        'lblSubjectNameOld
        '
        Me.lblSubjectNameOld.AutoSize = True
        Me.lblSubjectNameOld.Location = New System.Drawing.Point(16, 53)
        Me.lblSubjectNameOld.Name = "lblSubjectNameOld"
        Me.lblSubjectNameOld.Size = New System.Drawing.Size(77, 13)
        Me.lblSubjectNameOld.TabIndex = 46
        Me.lblSubjectNameOld.Text = "Subject Name:"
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
        Me.panPage3.Controls.Add(Me.grpFenrirexServerCert)
        Me.panPage3.Controls.Add(Me.cmdSelect)
        Me.panPage3.Controls.Add(Me.lblPage3Text)
        Me.panPage3.Location = New System.Drawing.Point(0, 362)
        Me.panPage3.Name = "panPage3"
        Me.panPage3.Size = New System.Drawing.Size(500, 253)
        Me.panPage3.TabIndex = 17
        '
        'grpFenrirexServerCert
        '
        Me.grpFenrirexServerCert.Controls.Add(Me.txtFriendlyName)
        Me.grpFenrirexServerCert.Controls.Add(Me.txtPrivateKey)
        Me.grpFenrirexServerCert.Controls.Add(Me.lblPrivateKey)
        Me.grpFenrirexServerCert.Controls.Add(Me.txtThumbprint)
        Me.grpFenrirexServerCert.Controls.Add(Me.lblThumbprint)
        Me.grpFenrirexServerCert.Controls.Add(Me.txtSubjectName)
        Me.grpFenrirexServerCert.Controls.Add(Me.lblFriendlyName)
        Me.grpFenrirexServerCert.Controls.Add(Me.lblSubjectName)
        Me.grpFenrirexServerCert.Location = New System.Drawing.Point(55, 68)
        Me.grpFenrirexServerCert.Name = "grpFenrirexServerCert"
        Me.grpFenrirexServerCert.Size = New System.Drawing.Size(389, 127)
        Me.grpFenrirexServerCert.TabIndex = 11
        Me.grpFenrirexServerCert.TabStop = False
        Me.grpFenrirexServerCert.Text = "Fenrirex Server Certificate:"
        '
        'txtFriendlyName
        '
        Me.txtFriendlyName.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtFriendlyName.CausesValidation = False
        Me.txtFriendlyName.Location = New System.Drawing.Point(100, 29)
        Me.txtFriendlyName.Name = "txtFriendlyName"
        Me.txtFriendlyName.ReadOnly = True
        Me.txtFriendlyName.Size = New System.Drawing.Size(283, 13)
        Me.txtFriendlyName.TabIndex = 11
        Me.txtFriendlyName.TabStop = False
        Me.txtFriendlyName.Text = "txtFriendlyName"
        '
        'txtPrivateKey
        '
        Me.txtPrivateKey.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtPrivateKey.CausesValidation = False
        Me.txtPrivateKey.Cursor = System.Windows.Forms.Cursors.Default
        Me.txtPrivateKey.Location = New System.Drawing.Point(100, 101)
        Me.txtPrivateKey.Name = "txtPrivateKey"
        Me.txtPrivateKey.ReadOnly = True
        Me.txtPrivateKey.Size = New System.Drawing.Size(283, 13)
        Me.txtPrivateKey.TabIndex = 14
        Me.txtPrivateKey.TabStop = False
        Me.txtPrivateKey.Text = "txtPrivateKey"
        '
        'lblPrivateKey
        '
        Me.lblPrivateKey.AutoSize = True
        Me.lblPrivateKey.Location = New System.Drawing.Point(16, 101)
        Me.lblPrivateKey.Name = "lblPrivateKey"
        Me.lblPrivateKey.Size = New System.Drawing.Size(64, 13)
        Me.lblPrivateKey.TabIndex = 52
        Me.lblPrivateKey.Text = "Private Key:"
        '
        'txtThumbprint
        '
        Me.txtThumbprint.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtThumbprint.CausesValidation = False
        Me.txtThumbprint.Cursor = System.Windows.Forms.Cursors.Default
        Me.txtThumbprint.Location = New System.Drawing.Point(100, 77)
        Me.txtThumbprint.Name = "txtThumbprint"
        Me.txtThumbprint.ReadOnly = True
        Me.txtThumbprint.Size = New System.Drawing.Size(283, 13)
        Me.txtThumbprint.TabIndex = 13
        Me.txtThumbprint.TabStop = False
        Me.txtThumbprint.Text = "txtThumbprint"
        '
        'lblThumbprint
        '
        Me.lblThumbprint.AutoSize = True
        Me.lblThumbprint.Location = New System.Drawing.Point(16, 77)
        Me.lblThumbprint.Name = "lblThumbprint"
        Me.lblThumbprint.Size = New System.Drawing.Size(63, 13)
        Me.lblThumbprint.TabIndex = 50
        Me.lblThumbprint.Text = "Thumbprint:"
        '
        'txtSubjectName
        '
        Me.txtSubjectName.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtSubjectName.CausesValidation = False
        Me.txtSubjectName.Cursor = System.Windows.Forms.Cursors.Default
        Me.txtSubjectName.Location = New System.Drawing.Point(100, 53)
        Me.txtSubjectName.Name = "txtSubjectName"
        Me.txtSubjectName.ReadOnly = True
        Me.txtSubjectName.Size = New System.Drawing.Size(283, 13)
        Me.txtSubjectName.TabIndex = 12
        Me.txtSubjectName.TabStop = False
        Me.txtSubjectName.Text = "txtSubjectName"
        '
        'lblFriendlyName
        '
        Me.lblFriendlyName.AutoSize = True
        Me.lblFriendlyName.Location = New System.Drawing.Point(16, 29)
        Me.lblFriendlyName.Name = "lblFriendlyName"
        Me.lblFriendlyName.Size = New System.Drawing.Size(77, 13)
        Me.lblFriendlyName.TabIndex = 48
        Me.lblFriendlyName.Text = "Friendly Name:"
        '
        'lblSubjectName
        '
        Me.lblSubjectName.AutoSize = True
        Me.lblSubjectName.Location = New System.Drawing.Point(16, 53)
        Me.lblSubjectName.Name = "lblSubjectName"
        Me.lblSubjectName.Size = New System.Drawing.Size(77, 13)
        Me.lblSubjectName.TabIndex = 46
        Me.lblSubjectName.Text = "Subject Name:"
        '
        'cmdSelect
        '
        Me.cmdSelect.Location = New System.Drawing.Point(369, 210)
        Me.cmdSelect.Name = "cmdSelect"
        Me.cmdSelect.Size = New System.Drawing.Size(75, 23)
        Me.cmdSelect.TabIndex = 16
        Me.cmdSelect.Text = "Select"
        Me.cmdSelect.UseVisualStyleBackColor = True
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
        'CertificateWizard
        '
        Me.AcceptButton = Me.cmdNext
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(1051, 979)
        Me.Controls.Add(Me.panPage10)
        Me.Controls.Add(Me.panPage7)
        Me.Controls.Add(Me.panPage8)
        Me.Controls.Add(Me.panPage6)
        Me.Controls.Add(Me.panPage5)
        Me.Controls.Add(Me.panPage9)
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
        Me.Name = "CertificateWizard"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Wizard"
        Me.TopMost = True
        Me.panPage1.ResumeLayout(False)
        Me.panPage1.PerformLayout()
        CType(Me.picPage1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.panPage5.ResumeLayout(False)
        Me.panHeader.ResumeLayout(False)
        Me.panPage6.ResumeLayout(False)
        Me.panPage4.ResumeLayout(False)
        Me.panPage4.PerformLayout()
        Me.panPage10.ResumeLayout(False)
        Me.panPage11.ResumeLayout(False)
        Me.panPage2.ResumeLayout(False)
        Me.grpExistingFenrirexServerCert.ResumeLayout(False)
        Me.grpExistingFenrirexServerCert.PerformLayout()
        Me.panPage3.ResumeLayout(False)
        Me.grpFenrirexServerCert.ResumeLayout(False)
        Me.grpFenrirexServerCert.PerformLayout()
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
    Friend WithEvents grpExistingFenrirexServerCert As System.Windows.Forms.GroupBox
    Friend WithEvents llbCertInfoOld As System.Windows.Forms.LinkLabel
    Friend WithEvents txtFriendlyNameOld As System.Windows.Forms.TextBox
    Friend WithEvents txtPrivateKeyOld As System.Windows.Forms.TextBox
    Friend WithEvents lblPrivateKeyOld As System.Windows.Forms.Label
    Friend WithEvents txtThumbprintOld As System.Windows.Forms.TextBox
    Friend WithEvents lblThumbprintOld As System.Windows.Forms.Label
    Friend WithEvents txtSubjectNameOld As System.Windows.Forms.TextBox
    Friend WithEvents lblFriendlyNameOld As System.Windows.Forms.Label
    Friend WithEvents lblSubjectNameOld As System.Windows.Forms.Label
    Friend WithEvents grpFenrirexServerCert As System.Windows.Forms.GroupBox
    Friend WithEvents txtFriendlyName As System.Windows.Forms.TextBox
    Friend WithEvents txtPrivateKey As System.Windows.Forms.TextBox
    Friend WithEvents lblPrivateKey As System.Windows.Forms.Label
    Friend WithEvents txtThumbprint As System.Windows.Forms.TextBox
    Friend WithEvents lblThumbprint As System.Windows.Forms.Label
    Friend WithEvents txtSubjectName As System.Windows.Forms.TextBox
    Friend WithEvents lblFriendlyName As System.Windows.Forms.Label
    Friend WithEvents lblSubjectName As System.Windows.Forms.Label
    Friend WithEvents cmdSelect As System.Windows.Forms.Button
    Friend WithEvents chkIAcknowledge As System.Windows.Forms.CheckBox
    Friend WithEvents lblPage7Text As System.Windows.Forms.Label

End Class
