<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MMCSettingsPropertiesPinPhraseForm
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.grbPolicySettings = New System.Windows.Forms.GroupBox()
        Me.chkUseMultipleQuestionsPerLogin = New System.Windows.Forms.CheckBox()
        Me.picPinGrid = New System.Windows.Forms.PictureBox()
        Me.dgvQuestions = New System.Windows.Forms.DataGridView()
        Me.colQuestionID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colQuestion = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.mnuQuestions = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuDeleteQuesion = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmdAdd = New System.Windows.Forms.Button()
        Me.lblCharsPerAnswer = New System.Windows.Forms.Label()
        Me.nudPinPhraseMinNumberOfQuestions = New System.Windows.Forms.NumericUpDown()
        Me.lblMinimumQuestions = New System.Windows.Forms.Label()
        Me.txtPinPhraseMessagePrefix = New System.Windows.Forms.TextBox()
        Me.lblMessagePrefixText = New System.Windows.Forms.Label()
        Me.nudPinPhraseMinLength = New System.Windows.Forms.NumericUpDown()
        Me.lblMinimumLength = New System.Windows.Forms.Label()
        Me.tipPinPhrase = New System.Windows.Forms.ToolTip(Me.components)
        Me.grbPolicySettings.SuspendLayout()
        CType(Me.picPinGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvQuestions, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuQuestions.SuspendLayout()
        CType(Me.nudPinPhraseMinNumberOfQuestions, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudPinPhraseMinLength, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grbPolicySettings
        '
        Me.grbPolicySettings.Controls.Add(Me.chkUseMultipleQuestionsPerLogin)
        Me.grbPolicySettings.Controls.Add(Me.picPinGrid)
        Me.grbPolicySettings.Controls.Add(Me.dgvQuestions)
        Me.grbPolicySettings.Controls.Add(Me.cmdAdd)
        Me.grbPolicySettings.Controls.Add(Me.lblCharsPerAnswer)
        Me.grbPolicySettings.Controls.Add(Me.nudPinPhraseMinNumberOfQuestions)
        Me.grbPolicySettings.Controls.Add(Me.lblMinimumQuestions)
        Me.grbPolicySettings.Controls.Add(Me.txtPinPhraseMessagePrefix)
        Me.grbPolicySettings.Controls.Add(Me.lblMessagePrefixText)
        Me.grbPolicySettings.Controls.Add(Me.nudPinPhraseMinLength)
        Me.grbPolicySettings.Controls.Add(Me.lblMinimumLength)
        Me.grbPolicySettings.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.grbPolicySettings.Location = New System.Drawing.Point(12, 15)
        Me.grbPolicySettings.Name = "grbPolicySettings"
        Me.grbPolicySettings.Size = New System.Drawing.Size(354, 326)
        Me.grbPolicySettings.TabIndex = 10
        Me.grbPolicySettings.TabStop = False
        Me.grbPolicySettings.Text = "Policy Settings"
        '
        'chkUseMultipleQuestionsPerLogin
        '
        Me.chkUseMultipleQuestionsPerLogin.AutoSize = True
        Me.chkUseMultipleQuestionsPerLogin.Location = New System.Drawing.Point(18, 295)
        Me.chkUseMultipleQuestionsPerLogin.Name = "chkUseMultipleQuestionsPerLogin"
        Me.chkUseMultipleQuestionsPerLogin.Size = New System.Drawing.Size(174, 17)
        Me.chkUseMultipleQuestionsPerLogin.TabIndex = 16
        Me.chkUseMultipleQuestionsPerLogin.Text = "Use multiple questions per login"
        Me.tipPinPhrase.SetToolTip(Me.chkUseMultipleQuestionsPerLogin, "The user will be asked for characters from answers to multiple questions when log" & _
        "ging in instead of just one question.")
        Me.chkUseMultipleQuestionsPerLogin.UseVisualStyleBackColor = True
        '
        'picPinGrid
        '
        Me.picPinGrid.BackColor = System.Drawing.SystemColors.Control
        Me.picPinGrid.ErrorImage = Nothing
        Me.picPinGrid.Image = My.Resources.Resources.PINphrase48x48
        Me.picPinGrid.InitialImage = Nothing
        Me.picPinGrid.Location = New System.Drawing.Point(292, 26)
        Me.picPinGrid.Name = "picPinGrid"
        Me.picPinGrid.Size = New System.Drawing.Size(48, 48)
        Me.picPinGrid.TabIndex = 61
        Me.picPinGrid.TabStop = False
        '
        'dgvQuestions
        '
        Me.dgvQuestions.AllowUserToAddRows = False
        Me.dgvQuestions.AllowUserToDeleteRows = False
        Me.dgvQuestions.AllowUserToResizeColumns = False
        Me.dgvQuestions.AllowUserToResizeRows = False
        Me.dgvQuestions.CausesValidation = False
        Me.dgvQuestions.ColumnHeadersHeight = 20
        Me.dgvQuestions.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgvQuestions.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colQuestionID, Me.colQuestion})
        Me.dgvQuestions.ContextMenuStrip = Me.mnuQuestions
        Me.dgvQuestions.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnKeystroke
        Me.dgvQuestions.Location = New System.Drawing.Point(18, 117)
        Me.dgvQuestions.MultiSelect = False
        Me.dgvQuestions.Name = "dgvQuestions"
        Me.dgvQuestions.RowHeadersVisible = False
        Me.dgvQuestions.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvQuestions.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvQuestions.Size = New System.Drawing.Size(322, 164)
        Me.dgvQuestions.TabIndex = 14
        '
        'colQuestionID
        '
        Me.colQuestionID.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.colQuestionID.HeaderText = "#"
        Me.colQuestionID.MaxInputLength = 3
        Me.colQuestionID.Name = "colQuestionID"
        Me.colQuestionID.ReadOnly = True
        Me.colQuestionID.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colQuestionID.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.colQuestionID.Width = 25
        '
        'colQuestion
        '
        Me.colQuestion.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colQuestion.HeaderText = "Question - What is..."
        Me.colQuestion.Name = "colQuestion"
        Me.colQuestion.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'mnuQuestions
        '
        Me.mnuQuestions.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDeleteQuesion})
        Me.mnuQuestions.Name = "mnuQuestions"
        Me.mnuQuestions.Size = New System.Drawing.Size(159, 26)
        '
        'mnuDeleteQuesion
        '
        Me.mnuDeleteQuesion.Name = "mnuDeleteQuesion"
        Me.mnuDeleteQuesion.Size = New System.Drawing.Size(158, 22)
        Me.mnuDeleteQuesion.Text = "Delete Question"
        '
        'cmdAdd
        '
        Me.cmdAdd.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdAdd.Location = New System.Drawing.Point(265, 291)
        Me.cmdAdd.Name = "cmdAdd"
        Me.cmdAdd.Size = New System.Drawing.Size(75, 23)
        Me.cmdAdd.TabIndex = 15
        Me.cmdAdd.Text = "Add"
        Me.cmdAdd.UseVisualStyleBackColor = True
        '
        'lblCharsPerAnswer
        '
        Me.lblCharsPerAnswer.AutoSize = True
        Me.lblCharsPerAnswer.Location = New System.Drawing.Point(187, 27)
        Me.lblCharsPerAnswer.Name = "lblCharsPerAnswer"
        Me.lblCharsPerAnswer.Size = New System.Drawing.Size(88, 13)
        Me.lblCharsPerAnswer.TabIndex = 57
        Me.lblCharsPerAnswer.Text = "chars per answer"
        '
        'nudPinPhraseMinNumberOfQuestions
        '
        Me.nudPinPhraseMinNumberOfQuestions.Location = New System.Drawing.Point(130, 56)
        Me.nudPinPhraseMinNumberOfQuestions.Name = "nudPinPhraseMinNumberOfQuestions"
        Me.nudPinPhraseMinNumberOfQuestions.Size = New System.Drawing.Size(56, 20)
        Me.nudPinPhraseMinNumberOfQuestions.TabIndex = 12
        Me.tipPinPhrase.SetToolTip(Me.nudPinPhraseMinNumberOfQuestions, "The minimum number of questions a user must provide answers to.")
        '
        'lblMinimumQuestions
        '
        Me.lblMinimumQuestions.AutoSize = True
        Me.lblMinimumQuestions.Location = New System.Drawing.Point(15, 58)
        Me.lblMinimumQuestions.Name = "lblMinimumQuestions"
        Me.lblMinimumQuestions.Size = New System.Drawing.Size(101, 13)
        Me.lblMinimumQuestions.TabIndex = 55
        Me.lblMinimumQuestions.Text = "Minimum Questions:"
        '
        'txtPinPhraseMessagePrefix
        '
        Me.txtPinPhraseMessagePrefix.Location = New System.Drawing.Point(130, 86)
        Me.txtPinPhraseMessagePrefix.Name = "txtPinPhraseMessagePrefix"
        Me.txtPinPhraseMessagePrefix.Size = New System.Drawing.Size(210, 20)
        Me.txtPinPhraseMessagePrefix.TabIndex = 13
        '
        'lblMessagePrefixText
        '
        Me.lblMessagePrefixText.AutoSize = True
        Me.lblMessagePrefixText.Location = New System.Drawing.Point(15, 89)
        Me.lblMessagePrefixText.Name = "lblMessagePrefixText"
        Me.lblMessagePrefixText.Size = New System.Drawing.Size(101, 13)
        Me.lblMessagePrefixText.TabIndex = 52
        Me.lblMessagePrefixText.Text = "Message prefix text:"
        '
        'nudPinPhraseMinLength
        '
        Me.nudPinPhraseMinLength.Location = New System.Drawing.Point(130, 25)
        Me.nudPinPhraseMinLength.Name = "nudPinPhraseMinLength"
        Me.nudPinPhraseMinLength.Size = New System.Drawing.Size(56, 20)
        Me.nudPinPhraseMinLength.TabIndex = 11
        Me.tipPinPhrase.SetToolTip(Me.nudPinPhraseMinLength, "The minimum number of characters required when a user provides an answer to a que" & _
        "stion.")
        '
        'lblMinimumLength
        '
        Me.lblMinimumLength.AutoSize = True
        Me.lblMinimumLength.Location = New System.Drawing.Point(15, 27)
        Me.lblMinimumLength.Name = "lblMinimumLength"
        Me.lblMinimumLength.Size = New System.Drawing.Size(87, 13)
        Me.lblMinimumLength.TabIndex = 0
        Me.lblMinimumLength.Text = "Minimum Length:"
        '
        'MMCSettingsPropertiesPinPhraseForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.grbPolicySettings)
        Me.Name = "MMCSettingsPropertiesPinPhraseForm"
        Me.Size = New System.Drawing.Size(378, 354)
        Me.grbPolicySettings.ResumeLayout(False)
        Me.grbPolicySettings.PerformLayout()
        CType(Me.picPinGrid, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvQuestions, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuQuestions.ResumeLayout(False)
        CType(Me.nudPinPhraseMinNumberOfQuestions, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudPinPhraseMinLength, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents grbPolicySettings As System.Windows.Forms.GroupBox
    Friend WithEvents lblMinimumLength As System.Windows.Forms.Label
    Friend WithEvents nudPinPhraseMinLength As System.Windows.Forms.NumericUpDown
    Friend WithEvents txtPinPhraseMessagePrefix As System.Windows.Forms.TextBox
    Friend WithEvents lblMessagePrefixText As System.Windows.Forms.Label
    Friend WithEvents nudPinPhraseMinNumberOfQuestions As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblMinimumQuestions As System.Windows.Forms.Label
    Friend WithEvents lblCharsPerAnswer As System.Windows.Forms.Label
    Friend WithEvents dgvQuestions As System.Windows.Forms.DataGridView
    Friend WithEvents cmdAdd As System.Windows.Forms.Button
    Friend WithEvents picPinGrid As System.Windows.Forms.PictureBox
    Friend WithEvents colQuestionID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colQuestion As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents chkUseMultipleQuestionsPerLogin As System.Windows.Forms.CheckBox
    Friend WithEvents tipPinPhrase As System.Windows.Forms.ToolTip
    Friend WithEvents mnuQuestions As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuDeleteQuesion As System.Windows.Forms.ToolStripMenuItem
End Class
