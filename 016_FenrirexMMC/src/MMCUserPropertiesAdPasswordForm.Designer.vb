<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MMCUserPropertiesAdPasswordForm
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
        Me.grbRandomisePassword = New System.Windows.Forms.GroupBox()
        Me.chkRandomiseAdPassword = New System.Windows.Forms.CheckBox()
        Me.cmdRandomiseNow = New System.Windows.Forms.Button()
        Me.erpProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.grpServerVaultPassword = New System.Windows.Forms.GroupBox()
        Me.lblUserHasAdPassword = New System.Windows.Forms.Label()
        Me.cmdRemove = New System.Windows.Forms.Button()
        Me.grbResetPassword = New System.Windows.Forms.GroupBox()
        Me.lblPassword2 = New System.Windows.Forms.Label()
        Me.lblPassword1 = New System.Windows.Forms.Label()
        Me.txtPassword2 = New System.Windows.Forms.TextBox()
        Me.txtPassword1 = New System.Windows.Forms.TextBox()
        Me.lblResetPassword = New System.Windows.Forms.Label()
        Me.cmdResetPassword = New System.Windows.Forms.Button()
        Me.chkMustChangePasswordAtNextLogon = New System.Windows.Forms.CheckBox()
        Me.grbRandomisePassword.SuspendLayout()
        CType(Me.erpProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpServerVaultPassword.SuspendLayout()
        Me.grbResetPassword.SuspendLayout()
        Me.SuspendLayout()
        '
        'grbRandomisePassword
        '
        Me.grbRandomisePassword.Controls.Add(Me.chkRandomiseAdPassword)
        Me.grbRandomisePassword.Controls.Add(Me.cmdRandomiseNow)
        Me.grbRandomisePassword.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.grbRandomisePassword.Location = New System.Drawing.Point(12, 279)
        Me.grbRandomisePassword.Name = "grbRandomisePassword"
        Me.grbRandomisePassword.Size = New System.Drawing.Size(354, 62)
        Me.grbRandomisePassword.TabIndex = 30
        Me.grbRandomisePassword.TabStop = False
        Me.grbRandomisePassword.Text = "Randomise Password"
        '
        'chkRandomiseAdPassword
        '
        Me.chkRandomiseAdPassword.AutoSize = True
        Me.chkRandomiseAdPassword.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkRandomiseAdPassword.Location = New System.Drawing.Point(18, 27)
        Me.chkRandomiseAdPassword.Name = "chkRandomiseAdPassword"
        Me.chkRandomiseAdPassword.Size = New System.Drawing.Size(205, 18)
        Me.chkRandomiseAdPassword.TabIndex = 31
        Me.chkRandomiseAdPassword.Text = "Randomise Password every XX days"
        Me.chkRandomiseAdPassword.UseVisualStyleBackColor = True
        '
        'cmdRandomiseNow
        '
        Me.cmdRandomiseNow.Location = New System.Drawing.Point(240, 24)
        Me.cmdRandomiseNow.Name = "cmdRandomiseNow"
        Me.cmdRandomiseNow.Size = New System.Drawing.Size(97, 23)
        Me.cmdRandomiseNow.TabIndex = 32
        Me.cmdRandomiseNow.Text = "Randomise &Now"
        Me.cmdRandomiseNow.UseVisualStyleBackColor = True
        '
        'erpProvider
        '
        Me.erpProvider.ContainerControl = Me
        '
        'grpServerVaultPassword
        '
        Me.grpServerVaultPassword.Controls.Add(Me.lblUserHasAdPassword)
        Me.grpServerVaultPassword.Controls.Add(Me.cmdRemove)
        Me.grpServerVaultPassword.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.grpServerVaultPassword.Location = New System.Drawing.Point(12, 183)
        Me.grpServerVaultPassword.Name = "grpServerVaultPassword"
        Me.grpServerVaultPassword.Size = New System.Drawing.Size(354, 90)
        Me.grpServerVaultPassword.TabIndex = 20
        Me.grpServerVaultPassword.TabStop = False
        Me.grpServerVaultPassword.Text = "Server Password Vault"
        '
        'lblUserHasAdPassword
        '
        Me.lblUserHasAdPassword.AutoSize = True
        Me.lblUserHasAdPassword.Location = New System.Drawing.Point(15, 25)
        Me.lblUserHasAdPassword.Name = "lblUserHasAdPassword"
        Me.lblUserHasAdPassword.Size = New System.Drawing.Size(272, 13)
        Me.lblUserHasAdPassword.TabIndex = 32
        Me.lblUserHasAdPassword.Text = "User has AD Password stored in Server Password Vault:"
        '
        'cmdRemove
        '
        Me.cmdRemove.Location = New System.Drawing.Point(240, 52)
        Me.cmdRemove.Name = "cmdRemove"
        Me.cmdRemove.Size = New System.Drawing.Size(97, 23)
        Me.cmdRemove.TabIndex = 21
        Me.cmdRemove.Text = "Remove"
        Me.cmdRemove.UseVisualStyleBackColor = True
        '
        'grbResetPassword
        '
        Me.grbResetPassword.Controls.Add(Me.cmdResetPassword)
        Me.grbResetPassword.Controls.Add(Me.chkMustChangePasswordAtNextLogon)
        Me.grbResetPassword.Controls.Add(Me.lblPassword2)
        Me.grbResetPassword.Controls.Add(Me.lblPassword1)
        Me.grbResetPassword.Controls.Add(Me.txtPassword2)
        Me.grbResetPassword.Controls.Add(Me.txtPassword1)
        Me.grbResetPassword.Controls.Add(Me.lblResetPassword)
        Me.grbResetPassword.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.grbResetPassword.Location = New System.Drawing.Point(12, 15)
        Me.grbResetPassword.Name = "grbResetPassword"
        Me.grbResetPassword.Size = New System.Drawing.Size(354, 162)
        Me.grbResetPassword.TabIndex = 10
        Me.grbResetPassword.TabStop = False
        Me.grbResetPassword.Text = "Reset Password"
        '
        'lblPassword2
        '
        Me.lblPassword2.AutoSize = True
        Me.lblPassword2.Location = New System.Drawing.Point(15, 92)
        Me.lblPassword2.Name = "lblPassword2"
        Me.lblPassword2.Size = New System.Drawing.Size(94, 13)
        Me.lblPassword2.TabIndex = 38
        Me.lblPassword2.Text = "Confirm Password:"
        '
        'lblPassword1
        '
        Me.lblPassword1.AutoSize = True
        Me.lblPassword1.Location = New System.Drawing.Point(15, 66)
        Me.lblPassword1.Name = "lblPassword1"
        Me.lblPassword1.Size = New System.Drawing.Size(81, 13)
        Me.lblPassword1.TabIndex = 37
        Me.lblPassword1.Text = "New Password:"
        '
        'txtPassword2
        '
        Me.txtPassword2.Location = New System.Drawing.Point(117, 89)
        Me.txtPassword2.MaxLength = 127
        Me.txtPassword2.Name = "txtPassword2"
        Me.txtPassword2.PasswordChar = Global.Microsoft.VisualBasic.ChrW(9679)
        Me.txtPassword2.Size = New System.Drawing.Size(220, 20)
        Me.txtPassword2.TabIndex = 12
        '
        'txtPassword1
        '
        Me.txtPassword1.Location = New System.Drawing.Point(117, 63)
        Me.txtPassword1.MaxLength = 127
        Me.txtPassword1.Name = "txtPassword1"
        Me.txtPassword1.PasswordChar = Global.Microsoft.VisualBasic.ChrW(9679)
        Me.txtPassword1.Size = New System.Drawing.Size(220, 20)
        Me.txtPassword1.TabIndex = 11
        '
        'lblResetPassword
        '
        Me.lblResetPassword.Location = New System.Drawing.Point(15, 25)
        Me.lblResetPassword.Name = "lblResetPassword"
        Me.lblResetPassword.Size = New System.Drawing.Size(333, 26)
        Me.lblResetPassword.TabIndex = 34
        Me.lblResetPassword.Text = "Reset the user's password in Active Directory and update it in the Password Vault" &
    ", if enabled."
        '
        'cmdResetPassword
        '
        Me.cmdResetPassword.Location = New System.Drawing.Point(240, 124)
        Me.cmdResetPassword.Name = "cmdResetPassword"
        Me.cmdResetPassword.Size = New System.Drawing.Size(97, 23)
        Me.cmdResetPassword.TabIndex = 14
        Me.cmdResetPassword.Text = "Reset Password"
        Me.cmdResetPassword.UseVisualStyleBackColor = True
        '
        'chkMustChangePasswordAtNextLogon
        '
        Me.chkMustChangePasswordAtNextLogon.AutoSize = True
        Me.chkMustChangePasswordAtNextLogon.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkMustChangePasswordAtNextLogon.Location = New System.Drawing.Point(18, 127)
        Me.chkMustChangePasswordAtNextLogon.Name = "chkMustChangePasswordAtNextLogon"
        Me.chkMustChangePasswordAtNextLogon.Size = New System.Drawing.Size(230, 18)
        Me.chkMustChangePasswordAtNextLogon.TabIndex = 13
        Me.chkMustChangePasswordAtNextLogon.Text = "User must change password at next logon"
        Me.chkMustChangePasswordAtNextLogon.UseVisualStyleBackColor = True
        '
        'MMCUserPropertiesAdPasswordForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.grbResetPassword)
        Me.Controls.Add(Me.grpServerVaultPassword)
        Me.Controls.Add(Me.grbRandomisePassword)
        Me.Name = "MMCUserPropertiesAdPasswordForm"
        Me.Size = New System.Drawing.Size(378, 354)
        Me.grbRandomisePassword.ResumeLayout(False)
        Me.grbRandomisePassword.PerformLayout()
        CType(Me.erpProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpServerVaultPassword.ResumeLayout(False)
        Me.grpServerVaultPassword.PerformLayout()
        Me.grbResetPassword.ResumeLayout(False)
        Me.grbResetPassword.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents grbRandomisePassword As System.Windows.Forms.GroupBox
    Friend WithEvents erpProvider As System.Windows.Forms.ErrorProvider
    Friend WithEvents grpServerVaultPassword As System.Windows.Forms.GroupBox
    Friend WithEvents chkRandomiseAdPassword As System.Windows.Forms.CheckBox
    Friend WithEvents cmdRandomiseNow As System.Windows.Forms.Button
    Friend WithEvents lblUserHasAdPassword As System.Windows.Forms.Label
    Friend WithEvents cmdRemove As System.Windows.Forms.Button
    Friend WithEvents grbResetPassword As System.Windows.Forms.GroupBox
    Friend WithEvents cmdResetPassword As System.Windows.Forms.Button
    Friend WithEvents lblResetPassword As System.Windows.Forms.Label
    Friend WithEvents txtPassword2 As System.Windows.Forms.TextBox
    Friend WithEvents txtPassword1 As System.Windows.Forms.TextBox
    Friend WithEvents lblPassword2 As System.Windows.Forms.Label
    Friend WithEvents lblPassword1 As System.Windows.Forms.Label
    Friend WithEvents chkMustChangePasswordAtNextLogon As System.Windows.Forms.CheckBox

End Class
