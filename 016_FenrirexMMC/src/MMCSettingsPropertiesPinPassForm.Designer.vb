<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MMCSettingsPropertiesPinPassForm
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MMCSettingsPropertiesPinPassForm))
        Me.grbPolicySettings = New System.Windows.Forms.GroupBox()
        Me.picPinGrid = New System.Windows.Forms.PictureBox()
        Me.lblPINPosition = New System.Windows.Forms.Label()
        Me.cmbPINPosition = New System.Windows.Forms.ComboBox()
        Me.chkRequirePIN = New System.Windows.Forms.CheckBox()
        Me.lblMinPINlength = New System.Windows.Forms.Label()
        Me.lblDigitsPerPIN = New System.Windows.Forms.Label()
        Me.nudPINMinLength = New System.Windows.Forms.NumericUpDown()
        Me.lblDigitsPerOTP = New System.Windows.Forms.Label()
        Me.lblPrefixNote = New System.Windows.Forms.Label()
        Me.txtPinPassMessagePrefix = New System.Windows.Forms.TextBox()
        Me.lblPinPassMessagePrefix = New System.Windows.Forms.Label()
        Me.nudPinPassMinLength = New System.Windows.Forms.NumericUpDown()
        Me.lblMinimumLength = New System.Windows.Forms.Label()
        Me.tipPINPosition = New System.Windows.Forms.ToolTip(Me.components)
        Me.grbPolicySettings.SuspendLayout()
        CType(Me.picPinGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudPINMinLength, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudPinPassMinLength, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grbPolicySettings
        '
        Me.grbPolicySettings.Controls.Add(Me.picPinGrid)
        Me.grbPolicySettings.Controls.Add(Me.lblPINPosition)
        Me.grbPolicySettings.Controls.Add(Me.cmbPINPosition)
        Me.grbPolicySettings.Controls.Add(Me.chkRequirePIN)
        Me.grbPolicySettings.Controls.Add(Me.lblMinPINlength)
        Me.grbPolicySettings.Controls.Add(Me.lblDigitsPerPIN)
        Me.grbPolicySettings.Controls.Add(Me.nudPINMinLength)
        Me.grbPolicySettings.Controls.Add(Me.lblDigitsPerOTP)
        Me.grbPolicySettings.Controls.Add(Me.lblPrefixNote)
        Me.grbPolicySettings.Controls.Add(Me.txtPinPassMessagePrefix)
        Me.grbPolicySettings.Controls.Add(Me.lblPinPassMessagePrefix)
        Me.grbPolicySettings.Controls.Add(Me.nudPinPassMinLength)
        Me.grbPolicySettings.Controls.Add(Me.lblMinimumLength)
        Me.grbPolicySettings.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.grbPolicySettings.Location = New System.Drawing.Point(12, 15)
        Me.grbPolicySettings.Name = "grbPolicySettings"
        Me.grbPolicySettings.Size = New System.Drawing.Size(354, 326)
        Me.grbPolicySettings.TabIndex = 10
        Me.grbPolicySettings.TabStop = False
        Me.grbPolicySettings.Text = "Policy Settings"
        '
        'picPinGrid
        '
        Me.picPinGrid.BackColor = System.Drawing.SystemColors.Control
        Me.picPinGrid.ErrorImage = Nothing
        Me.picPinGrid.Image = My.Resources.Resources.PINpass48x48
        Me.picPinGrid.InitialImage = Nothing
        Me.picPinGrid.Location = New System.Drawing.Point(18, 265)
        Me.picPinGrid.Name = "picPinGrid"
        Me.picPinGrid.Size = New System.Drawing.Size(48, 48)
        Me.picPinGrid.TabIndex = 26
        Me.picPinGrid.TabStop = False
        '
        'lblPINPosition
        '
        Me.lblPINPosition.Location = New System.Drawing.Point(15, 120)
        Me.lblPINPosition.Name = "lblPINPosition"
        Me.lblPINPosition.Size = New System.Drawing.Size(101, 30)
        Me.lblPINPosition.TabIndex = 64
        Me.lblPINPosition.Text = "PIN / Password Position:"
        '
        'cmbPINPosition
        '
        Me.cmbPINPosition.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmbPINPosition.FormattingEnabled = True
        Me.cmbPINPosition.Items.AddRange(New Object() {"Any", "Left", "Middle", "Right"})
        Me.cmbPINPosition.Location = New System.Drawing.Point(130, 117)
        Me.cmbPINPosition.Name = "cmbPINPosition"
        Me.cmbPINPosition.Size = New System.Drawing.Size(210, 21)
        Me.cmbPINPosition.TabIndex = 14
        '
        'chkRequirePIN
        '
        Me.chkRequirePIN.AutoSize = True
        Me.chkRequirePIN.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkRequirePIN.Location = New System.Drawing.Point(17, 27)
        Me.chkRequirePIN.Name = "chkRequirePIN"
        Me.chkRequirePIN.Size = New System.Drawing.Size(165, 18)
        Me.chkRequirePIN.TabIndex = 11
        Me.chkRequirePIN.Text = "Require PIN / AD Password"
        Me.chkRequirePIN.UseVisualStyleBackColor = True
        '
        'lblMinPINlength
        '
        Me.lblMinPINlength.AutoSize = True
        Me.lblMinPINlength.Location = New System.Drawing.Point(15, 89)
        Me.lblMinPINlength.Name = "lblMinPINlength"
        Me.lblMinPINlength.Size = New System.Drawing.Size(108, 13)
        Me.lblMinPINlength.TabIndex = 61
        Me.lblMinPINlength.Text = "Minimum PIN Length:"
        '
        'lblDigitsPerPIN
        '
        Me.lblDigitsPerPIN.AutoSize = True
        Me.lblDigitsPerPIN.Location = New System.Drawing.Point(187, 89)
        Me.lblDigitsPerPIN.Name = "lblDigitsPerPIN"
        Me.lblDigitsPerPIN.Size = New System.Drawing.Size(31, 13)
        Me.lblDigitsPerPIN.TabIndex = 60
        Me.lblDigitsPerPIN.Text = "digits"
        '
        'nudPINMinLength
        '
        Me.nudPINMinLength.Location = New System.Drawing.Point(130, 87)
        Me.nudPINMinLength.Name = "nudPINMinLength"
        Me.nudPINMinLength.Size = New System.Drawing.Size(56, 20)
        Me.nudPINMinLength.TabIndex = 13
        '
        'lblDigitsPerOTP
        '
        Me.lblDigitsPerOTP.AutoSize = True
        Me.lblDigitsPerOTP.Location = New System.Drawing.Point(187, 58)
        Me.lblDigitsPerOTP.Name = "lblDigitsPerOTP"
        Me.lblDigitsPerOTP.Size = New System.Drawing.Size(31, 13)
        Me.lblDigitsPerOTP.TabIndex = 58
        Me.lblDigitsPerOTP.Text = "digits"
        '
        'lblPrefixNote
        '
        Me.lblPrefixNote.Location = New System.Drawing.Point(18, 180)
        Me.lblPrefixNote.Name = "lblPrefixNote"
        Me.lblPrefixNote.Size = New System.Drawing.Size(322, 72)
        Me.lblPrefixNote.TabIndex = 51
        Me.lblPrefixNote.Text = resources.GetString("lblPrefixNote.Text")
        '
        'txtPinPassMessagePrefix
        '
        Me.txtPinPassMessagePrefix.Location = New System.Drawing.Point(130, 148)
        Me.txtPinPassMessagePrefix.Name = "txtPinPassMessagePrefix"
        Me.txtPinPassMessagePrefix.Size = New System.Drawing.Size(210, 20)
        Me.txtPinPassMessagePrefix.TabIndex = 15
        '
        'lblPinPassMessagePrefix
        '
        Me.lblPinPassMessagePrefix.AutoSize = True
        Me.lblPinPassMessagePrefix.Location = New System.Drawing.Point(15, 151)
        Me.lblPinPassMessagePrefix.Name = "lblPinPassMessagePrefix"
        Me.lblPinPassMessagePrefix.Size = New System.Drawing.Size(101, 13)
        Me.lblPinPassMessagePrefix.TabIndex = 49
        Me.lblPinPassMessagePrefix.Text = "Message prefix text:"
        '
        'nudPinPassMinLength
        '
        Me.nudPinPassMinLength.Location = New System.Drawing.Point(130, 56)
        Me.nudPinPassMinLength.Name = "nudPinPassMinLength"
        Me.nudPinPassMinLength.Size = New System.Drawing.Size(56, 20)
        Me.nudPinPassMinLength.TabIndex = 12
        '
        'lblMinimumLength
        '
        Me.lblMinimumLength.AutoSize = True
        Me.lblMinimumLength.Location = New System.Drawing.Point(15, 58)
        Me.lblMinimumLength.Name = "lblMinimumLength"
        Me.lblMinimumLength.Size = New System.Drawing.Size(112, 13)
        Me.lblMinimumLength.TabIndex = 0
        Me.lblMinimumLength.Text = "Minimum OTP Length:"
        '
        'tipPINPosition
        '
        Me.tipPINPosition.AutoPopDelay = 10000
        Me.tipPINPosition.InitialDelay = 200
        Me.tipPINPosition.IsBalloon = True
        Me.tipPINPosition.ReshowDelay = 100
        '
        'MMCSettingsPropertiesPinPassForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.grbPolicySettings)
        Me.Name = "MMCSettingsPropertiesPinPassForm"
        Me.Size = New System.Drawing.Size(378, 354)
        Me.grbPolicySettings.ResumeLayout(False)
        Me.grbPolicySettings.PerformLayout()
        CType(Me.picPinGrid, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudPINMinLength, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudPinPassMinLength, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents grbPolicySettings As System.Windows.Forms.GroupBox
    Friend WithEvents lblMinimumLength As System.Windows.Forms.Label
    Friend WithEvents nudPinPassMinLength As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblPinPassMessagePrefix As System.Windows.Forms.Label
    Friend WithEvents txtPinPassMessagePrefix As System.Windows.Forms.TextBox
    Friend WithEvents lblPrefixNote As System.Windows.Forms.Label
    Friend WithEvents lblDigitsPerOTP As System.Windows.Forms.Label
    Friend WithEvents lblMinPINlength As System.Windows.Forms.Label
    Friend WithEvents lblDigitsPerPIN As System.Windows.Forms.Label
    Friend WithEvents nudPINMinLength As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkRequirePIN As System.Windows.Forms.CheckBox
    Friend WithEvents lblPINPosition As System.Windows.Forms.Label
    Friend WithEvents cmbPINPosition As System.Windows.Forms.ComboBox
    Friend WithEvents picPinGrid As System.Windows.Forms.PictureBox
    Friend WithEvents tipPINPosition As System.Windows.Forms.ToolTip

End Class
