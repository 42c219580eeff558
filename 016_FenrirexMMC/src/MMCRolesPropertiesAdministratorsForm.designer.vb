<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MMCRolesPropertiesAdministratorsForm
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
        Me.grpOperatorUsers = New System.Windows.Forms.GroupBox()
        Me.cmdOperatorBrowse = New System.Windows.Forms.Button()
        Me.txtOperators = New System.Windows.Forms.TextBox()
        Me.lblOperators = New System.Windows.Forms.Label()
        Me.grpAdministratorUsers = New System.Windows.Forms.GroupBox()
        Me.cmdAdministratorBrowse = New System.Windows.Forms.Button()
        Me.txtAdministrators = New System.Windows.Forms.TextBox()
        Me.lblAdministrators = New System.Windows.Forms.Label()
        Me.grpOperatorUsers.SuspendLayout()
        Me.grpAdministratorUsers.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpOperatorUsers
        '
        Me.grpOperatorUsers.Controls.Add(Me.cmdOperatorBrowse)
        Me.grpOperatorUsers.Controls.Add(Me.txtOperators)
        Me.grpOperatorUsers.Controls.Add(Me.lblOperators)
        Me.grpOperatorUsers.Location = New System.Drawing.Point(12, 181)
        Me.grpOperatorUsers.Name = "grpOperatorUsers"
        Me.grpOperatorUsers.Size = New System.Drawing.Size(354, 160)
        Me.grpOperatorUsers.TabIndex = 20
        Me.grpOperatorUsers.TabStop = False
        Me.grpOperatorUsers.Text = "Operator Users"
        '
        'cmdOperatorBrowse
        '
        Me.cmdOperatorBrowse.Location = New System.Drawing.Point(262, 90)
        Me.cmdOperatorBrowse.Name = "cmdOperatorBrowse"
        Me.cmdOperatorBrowse.Size = New System.Drawing.Size(75, 23)
        Me.cmdOperatorBrowse.TabIndex = 3
        Me.cmdOperatorBrowse.Text = "Browse..."
        Me.cmdOperatorBrowse.UseVisualStyleBackColor = True
        '
        'txtOperators
        '
        Me.txtOperators.BackColor = System.Drawing.SystemColors.Window
        Me.txtOperators.Location = New System.Drawing.Point(18, 64)
        Me.txtOperators.Name = "txtOperators"
        Me.txtOperators.ReadOnly = True
        Me.txtOperators.Size = New System.Drawing.Size(319, 20)
        Me.txtOperators.TabIndex = 4
        '
        'lblOperators
        '
        Me.lblOperators.Location = New System.Drawing.Point(17, 28)
        Me.lblOperators.Name = "lblOperators"
        Me.lblOperators.Size = New System.Drawing.Size(320, 27)
        Me.lblOperators.TabIndex = 5
        Me.lblOperators.Text = "Fenrirex Operators only have limited administrative access via the Web Operator P" &
    "ortal."
        '
        'grpAdministratorUsers
        '
        Me.grpAdministratorUsers.Controls.Add(Me.cmdAdministratorBrowse)
        Me.grpAdministratorUsers.Controls.Add(Me.txtAdministrators)
        Me.grpAdministratorUsers.Controls.Add(Me.lblAdministrators)
        Me.grpAdministratorUsers.Location = New System.Drawing.Point(12, 15)
        Me.grpAdministratorUsers.Name = "grpAdministratorUsers"
        Me.grpAdministratorUsers.Size = New System.Drawing.Size(354, 160)
        Me.grpAdministratorUsers.TabIndex = 10
        Me.grpAdministratorUsers.TabStop = False
        Me.grpAdministratorUsers.Text = "Administrator Users"
        '
        'cmdAdministratorBrowse
        '
        Me.cmdAdministratorBrowse.Location = New System.Drawing.Point(262, 90)
        Me.cmdAdministratorBrowse.Name = "cmdAdministratorBrowse"
        Me.cmdAdministratorBrowse.Size = New System.Drawing.Size(75, 23)
        Me.cmdAdministratorBrowse.TabIndex = 0
        Me.cmdAdministratorBrowse.Text = "Browse..."
        Me.cmdAdministratorBrowse.UseVisualStyleBackColor = True
        '
        'txtAdministrators
        '
        Me.txtAdministrators.BackColor = System.Drawing.SystemColors.Window
        Me.txtAdministrators.Location = New System.Drawing.Point(18, 64)
        Me.txtAdministrators.Name = "txtAdministrators"
        Me.txtAdministrators.ReadOnly = True
        Me.txtAdministrators.Size = New System.Drawing.Size(319, 20)
        Me.txtAdministrators.TabIndex = 1
        '
        'lblAdministrators
        '
        Me.lblAdministrators.Location = New System.Drawing.Point(17, 28)
        Me.lblAdministrators.Name = "lblAdministrators"
        Me.lblAdministrators.Size = New System.Drawing.Size(320, 27)
        Me.lblAdministrators.TabIndex = 2
        Me.lblAdministrators.Text = "Fenrirex Administrators have full access to all system features and functionalit" &
    "y."
        '
        'MMCRolesPropertiesAdministratorsForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.grpAdministratorUsers)
        Me.Controls.Add(Me.grpOperatorUsers)
        Me.Name = "MMCRolesPropertiesAdministratorsForm"
        Me.Size = New System.Drawing.Size(378, 354)
        Me.grpOperatorUsers.ResumeLayout(False)
        Me.grpOperatorUsers.PerformLayout()
        Me.grpAdministratorUsers.ResumeLayout(False)
        Me.grpAdministratorUsers.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents grpOperatorUsers As GroupBox
    Friend WithEvents grpAdministratorUsers As GroupBox
    Friend WithEvents lblAdministrators As Label
    Friend WithEvents txtAdministrators As TextBox
    Friend WithEvents cmdAdministratorBrowse As Button
    Friend WithEvents cmdOperatorBrowse As Button
    Friend WithEvents txtOperators As TextBox
    Friend WithEvents lblOperators As Label
End Class
