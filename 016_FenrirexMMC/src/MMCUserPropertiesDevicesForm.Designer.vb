<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MMCUserPropertiesDevicesForm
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
        Me.dgvTokenDevices = New System.Windows.Forms.DataGridView()
        Me.deviceEnabled = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.deviceType = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.deviceID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cmsDeviceTokens = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuDeleteDevice = New System.Windows.Forms.ToolStripMenuItem()
        Me.tipTool = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdNewSeed = New System.Windows.Forms.Button()
        Me.lblRemoteSeed = New System.Windows.Forms.Label()
        Me.txtRemoteSeed = New System.Windows.Forms.TextBox()
        Me.chkEnableRemoteSeed = New System.Windows.Forms.CheckBox()
        Me.grpRemoteSeed = New System.Windows.Forms.GroupBox()
        CType(Me.dgvTokenDevices, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cmsDeviceTokens.SuspendLayout()
        Me.grpRemoteSeed.SuspendLayout()
        Me.SuspendLayout()
        '
        'dgvTokenDevices
        '
        Me.dgvTokenDevices.AllowUserToDeleteRows = False
        Me.dgvTokenDevices.AllowUserToResizeColumns = False
        Me.dgvTokenDevices.AllowUserToResizeRows = False
        Me.dgvTokenDevices.CausesValidation = False
        Me.dgvTokenDevices.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        Me.dgvTokenDevices.ColumnHeadersHeight = 20
        Me.dgvTokenDevices.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgvTokenDevices.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.deviceEnabled, Me.deviceType, Me.deviceID})
        Me.dgvTokenDevices.ContextMenuStrip = Me.cmsDeviceTokens
        Me.dgvTokenDevices.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnKeystroke
        Me.dgvTokenDevices.Location = New System.Drawing.Point(12, 15)
        Me.dgvTokenDevices.MultiSelect = False
        Me.dgvTokenDevices.Name = "dgvTokenDevices"
        Me.dgvTokenDevices.RowHeadersWidth = 21
        Me.dgvTokenDevices.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.dgvTokenDevices.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.dgvTokenDevices.ShowRowErrors = False
        Me.dgvTokenDevices.Size = New System.Drawing.Size(354, 240)
        Me.dgvTokenDevices.TabIndex = 1
        '
        'deviceEnabled
        '
        Me.deviceEnabled.HeaderText = "Enabled"
        Me.deviceEnabled.MinimumWidth = 48
        Me.deviceEnabled.Name = "deviceEnabled"
        Me.deviceEnabled.Width = 48
        '
        'deviceType
        '
        Me.deviceType.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.deviceType.HeaderText = "Device Type"
        Me.deviceType.MinimumWidth = 162
        Me.deviceType.Name = "deviceType"
        Me.deviceType.Width = 162
        '
        'deviceID
        '
        Me.deviceID.HeaderText = "Device ID"
        Me.deviceID.MaxInputLength = 20
        Me.deviceID.MinimumWidth = 121
        Me.deviceID.Name = "deviceID"
        Me.deviceID.Width = 121
        '
        'cmsDeviceTokens
        '
        Me.cmsDeviceTokens.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDeleteDevice})
        Me.cmsDeviceTokens.Name = "cmsDeviceTokens"
        Me.cmsDeviceTokens.Size = New System.Drawing.Size(146, 26)
        '
        'mnuDeleteDevice
        '
        Me.mnuDeleteDevice.Name = "mnuDeleteDevice"
        Me.mnuDeleteDevice.Size = New System.Drawing.Size(145, 22)
        Me.mnuDeleteDevice.Text = "Delete Device"
        '
        'tipTool
        '
        Me.tipTool.ShowAlways = True
        '
        'cmdNewSeed
        '
        Me.cmdNewSeed.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdNewSeed.Location = New System.Drawing.Point(269, 47)
        Me.cmdNewSeed.Name = "cmdNewSeed"
        Me.cmdNewSeed.Size = New System.Drawing.Size(75, 23)
        Me.cmdNewSeed.TabIndex = 23
        Me.cmdNewSeed.Text = "&New Seed"
        Me.cmdNewSeed.UseVisualStyleBackColor = True
        '
        'lblRemoteSeed
        '
        Me.lblRemoteSeed.AutoSize = True
        Me.lblRemoteSeed.Location = New System.Drawing.Point(15, 52)
        Me.lblRemoteSeed.Name = "lblRemoteSeed"
        Me.lblRemoteSeed.Size = New System.Drawing.Size(93, 13)
        Me.lblRemoteSeed.TabIndex = 24
        Me.lblRemoteSeed.Text = "User remote seed:"
        '
        'txtRemoteSeed
        '
        Me.txtRemoteSeed.BackColor = System.Drawing.SystemColors.Window
        Me.txtRemoteSeed.Location = New System.Drawing.Point(117, 49)
        Me.txtRemoteSeed.Name = "txtRemoteSeed"
        Me.txtRemoteSeed.ReadOnly = True
        Me.txtRemoteSeed.Size = New System.Drawing.Size(146, 20)
        Me.txtRemoteSeed.TabIndex = 22
        '
        'chkEnableRemoteSeed
        '
        Me.chkEnableRemoteSeed.AutoSize = True
        Me.chkEnableRemoteSeed.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkEnableRemoteSeed.Location = New System.Drawing.Point(18, 23)
        Me.chkEnableRemoteSeed.Name = "chkEnableRemoteSeed"
        Me.chkEnableRemoteSeed.Size = New System.Drawing.Size(203, 18)
        Me.chkEnableRemoteSeed.TabIndex = 21
        Me.chkEnableRemoteSeed.Text = "Enable Remote Seed for soft tokens"
        Me.chkEnableRemoteSeed.UseVisualStyleBackColor = True
        '
        'grpRemoteSeed
        '
        Me.grpRemoteSeed.Controls.Add(Me.chkEnableRemoteSeed)
        Me.grpRemoteSeed.Controls.Add(Me.txtRemoteSeed)
        Me.grpRemoteSeed.Controls.Add(Me.lblRemoteSeed)
        Me.grpRemoteSeed.Controls.Add(Me.cmdNewSeed)
        Me.grpRemoteSeed.Location = New System.Drawing.Point(12, 260)
        Me.grpRemoteSeed.Name = "grpRemoteSeed"
        Me.grpRemoteSeed.Size = New System.Drawing.Size(354, 81)
        Me.grpRemoteSeed.TabIndex = 20
        Me.grpRemoteSeed.TabStop = False
        Me.grpRemoteSeed.Text = "Remote Seed"
        '
        'MMCUserPropertiesDevicesForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.grpRemoteSeed)
        Me.Controls.Add(Me.dgvTokenDevices)
        Me.Name = "MMCUserPropertiesDevicesForm"
        Me.Size = New System.Drawing.Size(378, 354)
        CType(Me.dgvTokenDevices, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cmsDeviceTokens.ResumeLayout(False)
        Me.grpRemoteSeed.ResumeLayout(False)
        Me.grpRemoteSeed.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents dgvTokenDevices As System.Windows.Forms.DataGridView
    Friend WithEvents tipTool As System.Windows.Forms.ToolTip
    Friend WithEvents cmsDeviceTokens As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuDeleteDevice As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmdNewSeed As System.Windows.Forms.Button
    Friend WithEvents lblRemoteSeed As System.Windows.Forms.Label
    Friend WithEvents txtRemoteSeed As System.Windows.Forms.TextBox
    Friend WithEvents deviceEnabled As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents deviceType As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents deviceID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents chkEnableRemoteSeed As System.Windows.Forms.CheckBox
    Friend WithEvents grpRemoteSeed As System.Windows.Forms.GroupBox
End Class
