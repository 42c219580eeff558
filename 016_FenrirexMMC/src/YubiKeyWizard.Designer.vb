Imports System.ComponentModel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class YubiKeyWizard
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(YubiKeyWizard))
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
        Me.lblPage4Text = New System.Windows.Forms.Label()
        Me.panPage10 = New System.Windows.Forms.Panel()
        Me.lblPage10Text = New System.Windows.Forms.Label()
        Me.panPage11 = New System.Windows.Forms.Panel()
        Me.rtbProgress = New System.Windows.Forms.RichTextBox()
        Me.prbProgress = New System.Windows.Forms.ProgressBar()
        Me.lblPage11Text = New System.Windows.Forms.Label()
        Me.panPage2 = New System.Windows.Forms.Panel()
        Me.rbtRemoveData = New System.Windows.Forms.RadioButton()
        Me.rbtImportData = New System.Windows.Forms.RadioButton()
        Me.lblPage2Text = New System.Windows.Forms.Label()
        Me.panPage3 = New System.Windows.Forms.Panel()
        Me.cmdBrowseCSV = New System.Windows.Forms.Button()
        Me.lblYubiKeyCSVPath = New System.Windows.Forms.Label()
        Me.txtYubiKeyCSVPath = New System.Windows.Forms.TextBox()
        Me.lblPage3Text = New System.Windows.Forms.Label()
        Me.panPage8 = New System.Windows.Forms.Panel()
        Me.lblPage8Text = New System.Windows.Forms.Label()
        Me.panPage9 = New System.Windows.Forms.Panel()
        Me.lblPage9Text = New System.Windows.Forms.Label()
        Me.panPage7 = New System.Windows.Forms.Panel()
        Me.lblPage7Text = New System.Windows.Forms.Label()
        Me.erpProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.ofdImportYubiKeyFile = New System.Windows.Forms.OpenFileDialog()
        Me.panPage1.SuspendLayout()
        CType(Me.picPage1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.panPage5.SuspendLayout()
        Me.panHeader.SuspendLayout()
        Me.panPage6.SuspendLayout()
        Me.panPage4.SuspendLayout()
        Me.panPage10.SuspendLayout()
        Me.panPage11.SuspendLayout()
        Me.panPage2.SuspendLayout()
        Me.panPage3.SuspendLayout()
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
        Me.picPage1.Image = My.Resources.Resources.MMC_Wizard_YubiKey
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
        Me.panPage4.Controls.Add(Me.lblPage4Text)
        Me.panPage4.Location = New System.Drawing.Point(510, 362)
        Me.panPage4.Name = "panPage4"
        Me.panPage4.Size = New System.Drawing.Size(500, 253)
        Me.panPage4.TabIndex = 15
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
        Me.panPage2.Controls.Add(Me.rbtRemoveData)
        Me.panPage2.Controls.Add(Me.rbtImportData)
        Me.panPage2.Controls.Add(Me.lblPage2Text)
        Me.panPage2.Location = New System.Drawing.Point(510, 62)
        Me.panPage2.Name = "panPage2"
        Me.panPage2.Size = New System.Drawing.Size(500, 253)
        Me.panPage2.TabIndex = 16
        '
        'rbtRemoveData
        '
        Me.rbtRemoveData.AutoSize = True
        Me.rbtRemoveData.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rbtRemoveData.Location = New System.Drawing.Point(110, 119)
        Me.rbtRemoveData.Name = "rbtRemoveData"
        Me.rbtRemoveData.Size = New System.Drawing.Size(175, 18)
        Me.rbtRemoveData.TabIndex = 12
        Me.rbtRemoveData.Text = "Remove existing YubiKey data"
        Me.rbtRemoveData.UseVisualStyleBackColor = True
        '
        'rbtImportData
        '
        Me.rbtImportData.AutoSize = True
        Me.rbtImportData.Checked = True
        Me.rbtImportData.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rbtImportData.Location = New System.Drawing.Point(110, 92)
        Me.rbtImportData.Name = "rbtImportData"
        Me.rbtImportData.Size = New System.Drawing.Size(224, 18)
        Me.rbtImportData.TabIndex = 11
        Me.rbtImportData.TabStop = True
        Me.rbtImportData.Text = "Import YubiKey Personalization Tool data"
        Me.rbtImportData.UseVisualStyleBackColor = True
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
        Me.panPage3.Controls.Add(Me.cmdBrowseCSV)
        Me.panPage3.Controls.Add(Me.lblYubiKeyCSVPath)
        Me.panPage3.Controls.Add(Me.txtYubiKeyCSVPath)
        Me.panPage3.Controls.Add(Me.lblPage3Text)
        Me.panPage3.Location = New System.Drawing.Point(0, 362)
        Me.panPage3.Name = "panPage3"
        Me.panPage3.Size = New System.Drawing.Size(500, 253)
        Me.panPage3.TabIndex = 17
        '
        'cmdBrowseCSV
        '
        Me.cmdBrowseCSV.Location = New System.Drawing.Point(366, 145)
        Me.cmdBrowseCSV.Name = "cmdBrowseCSV"
        Me.cmdBrowseCSV.Size = New System.Drawing.Size(75, 23)
        Me.cmdBrowseCSV.TabIndex = 12
        Me.cmdBrowseCSV.Text = "&Browse..."
        Me.cmdBrowseCSV.UseVisualStyleBackColor = True
        '
        'lblYubiKeyCSVPath
        '
        Me.lblYubiKeyCSVPath.AutoSize = True
        Me.lblYubiKeyCSVPath.Location = New System.Drawing.Point(60, 103)
        Me.lblYubiKeyCSVPath.Name = "lblYubiKeyCSVPath"
        Me.lblYubiKeyCSVPath.Size = New System.Drawing.Size(211, 13)
        Me.lblYubiKeyCSVPath.TabIndex = 16
        Me.lblYubiKeyCSVPath.Text = "YubiKey Personalization Tool CSV file path:"
        '
        'txtYubiKeyCSVPath
        '
        Me.txtYubiKeyCSVPath.Location = New System.Drawing.Point(63, 119)
        Me.txtYubiKeyCSVPath.Name = "txtYubiKeyCSVPath"
        Me.txtYubiKeyCSVPath.Size = New System.Drawing.Size(378, 20)
        Me.txtYubiKeyCSVPath.TabIndex = 11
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
        'ofdImportYubiKeyFile
        '
        Me.ofdImportYubiKeyFile.AddExtension = False
        Me.ofdImportYubiKeyFile.DefaultExt = "lic"
        Me.ofdImportYubiKeyFile.Filter = "YubiKey CSV Files|*.csv"
        Me.ofdImportYubiKeyFile.RestoreDirectory = True
        Me.ofdImportYubiKeyFile.Title = "YubiKey Personalization Tool CSV File"
        '
        'YubiKeyWizard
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
        Me.Name = "YubiKeyWizard"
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
        Me.panPage10.ResumeLayout(False)
        Me.panPage11.ResumeLayout(False)
        Me.panPage2.ResumeLayout(False)
        Me.panPage2.PerformLayout()
        Me.panPage3.ResumeLayout(False)
        Me.panPage3.PerformLayout()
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
    Friend WithEvents ofdImportYubiKeyFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents rbtRemoveData As System.Windows.Forms.RadioButton
    Friend WithEvents rbtImportData As System.Windows.Forms.RadioButton
    Friend WithEvents cmdBrowseCSV As System.Windows.Forms.Button
    Friend WithEvents lblYubiKeyCSVPath As System.Windows.Forms.Label
    Friend WithEvents txtYubiKeyCSVPath As System.Windows.Forms.TextBox
    Friend WithEvents lblPage7Text As System.Windows.Forms.Label
End Class
