<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MMCRolesPropertiesRadiusForm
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
        Me.grpRadiusUsers = New System.Windows.Forms.GroupBox()
        Me.chkEnableRadiusGroup = New System.Windows.Forms.CheckBox()
        Me.cmdRadiusBrowse = New System.Windows.Forms.Button()
        Me.txtRadiusGroup = New System.Windows.Forms.TextBox()
        Me.lblRadiusText = New System.Windows.Forms.Label()
        Me.grpRadiusUsers.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpRadiusUsers
        '
        Me.grpRadiusUsers.Controls.Add(Me.chkEnableRadiusGroup)
        Me.grpRadiusUsers.Controls.Add(Me.cmdRadiusBrowse)
        Me.grpRadiusUsers.Controls.Add(Me.txtRadiusGroup)
        Me.grpRadiusUsers.Controls.Add(Me.lblRadiusText)
        Me.grpRadiusUsers.Location = New System.Drawing.Point(12, 15)
        Me.grpRadiusUsers.Name = "grpRadiusUsers"
        Me.grpRadiusUsers.Size = New System.Drawing.Size(354, 160)
        Me.grpRadiusUsers.TabIndex = 20
        Me.grpRadiusUsers.TabStop = False
        Me.grpRadiusUsers.Text = "RADIUS Users"
        '
        'chkEnableRadiusGroup
        '
        Me.chkEnableRadiusGroup.AutoSize = True
        Me.chkEnableRadiusGroup.Location = New System.Drawing.Point(17, 28)
        Me.chkEnableRadiusGroup.Name = "chkEnableRadiusGroup"
        Me.chkEnableRadiusGroup.Size = New System.Drawing.Size(133, 17)
        Me.chkEnableRadiusGroup.TabIndex = 21
        Me.chkEnableRadiusGroup.Text = "Enable RADIUS group"
        Me.chkEnableRadiusGroup.UseVisualStyleBackColor = True
        '
        'cmdRadiusBrowse
        '
        Me.cmdRadiusBrowse.Location = New System.Drawing.Point(262, 124)
        Me.cmdRadiusBrowse.Name = "cmdRadiusBrowse"
        Me.cmdRadiusBrowse.Size = New System.Drawing.Size(75, 23)
        Me.cmdRadiusBrowse.TabIndex = 23
        Me.cmdRadiusBrowse.Text = "Browse..."
        Me.cmdRadiusBrowse.UseVisualStyleBackColor = True
        '
        'txtRadiusGroup
        '
        Me.txtRadiusGroup.BackColor = System.Drawing.SystemColors.Window
        Me.txtRadiusGroup.Location = New System.Drawing.Point(17, 98)
        Me.txtRadiusGroup.Name = "txtRadiusGroup"
        Me.txtRadiusGroup.ReadOnly = True
        Me.txtRadiusGroup.Size = New System.Drawing.Size(320, 20)
        Me.txtRadiusGroup.TabIndex = 22
        '
        'lblRadiusText
        '
        Me.lblRadiusText.Location = New System.Drawing.Point(14, 54)
        Me.lblRadiusText.Name = "lblRadiusText"
        Me.lblRadiusText.Size = New System.Drawing.Size(320, 27)
        Me.lblRadiusText.TabIndex = 2
        Me.lblRadiusText.Text = "Only members of the specified group are able to access resources via RADIUS if a " &
            "group is enabled."
        '
        'MMCRolesPropertiesRadiusForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.grpRadiusUsers)
        Me.Name = "MMCRolesPropertiesRadiusForm"
        Me.Size = New System.Drawing.Size(378, 354)
        Me.grpRadiusUsers.ResumeLayout(False)
        Me.grpRadiusUsers.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents grpRadiusUsers As Windows.Forms.GroupBox
    Friend WithEvents lblRadiusText As Windows.Forms.Label
    Friend WithEvents txtRadiusGroup As Windows.Forms.TextBox
    Friend WithEvents cmdRadiusBrowse As Windows.Forms.Button
    Friend WithEvents chkEnableRadiusGroup As Windows.Forms.CheckBox
End Class
