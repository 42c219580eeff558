<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEdit
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmEdit))
        Me.dgvProfiles = New System.Windows.Forms.DataGridView()
        Me.ProfileName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.MatrixSize = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.RemoteSeed = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cmsProfiles = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmdOk = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.lblBuildVersion = New System.Windows.Forms.Label()
        CType(Me.dgvProfiles, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cmsProfiles.SuspendLayout()
        Me.SuspendLayout()
        '
        'dgvProfiles
        '
        Me.dgvProfiles.AllowUserToDeleteRows = False
        Me.dgvProfiles.AllowUserToResizeColumns = False
        Me.dgvProfiles.AllowUserToResizeRows = False
        Me.dgvProfiles.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        Me.dgvProfiles.ColumnHeadersHeight = 20
        Me.dgvProfiles.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgvProfiles.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ProfileName, Me.MatrixSize, Me.RemoteSeed})
        Me.dgvProfiles.ContextMenuStrip = Me.cmsProfiles
        Me.dgvProfiles.Dock = System.Windows.Forms.DockStyle.Top
        Me.dgvProfiles.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.dgvProfiles.Location = New System.Drawing.Point(0, 0)
        Me.dgvProfiles.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.dgvProfiles.MultiSelect = False
        Me.dgvProfiles.Name = "dgvProfiles"
        Me.dgvProfiles.RowHeadersWidth = 26
        Me.dgvProfiles.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.dgvProfiles.Size = New System.Drawing.Size(836, 469)
        Me.dgvProfiles.TabIndex = 10
        '
        'ProfileName
        '
        Me.ProfileName.FillWeight = 200.0!
        Me.ProfileName.HeaderText = "Profile Name"
        Me.ProfileName.MaxInputLength = 200
        Me.ProfileName.MinimumWidth = 205
        Me.ProfileName.Name = "ProfileName"
        Me.ProfileName.Width = 205
        '
        'MatrixSize
        '
        Me.MatrixSize.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.MatrixSize.HeaderText = "Matrix Size"
        Me.MatrixSize.Items.AddRange(New Object() {"6x6", "8x8"})
        Me.MatrixSize.MinimumWidth = 65
        Me.MatrixSize.Name = "MatrixSize"
        Me.MatrixSize.Width = 65
        '
        'RemoteSeed
        '
        Me.RemoteSeed.FillWeight = 120.0!
        Me.RemoteSeed.HeaderText = "Remote Seed"
        Me.RemoteSeed.MaxInputLength = 10
        Me.RemoteSeed.MinimumWidth = 120
        Me.RemoteSeed.Name = "RemoteSeed"
        Me.RemoteSeed.Width = 120
        '
        'cmsProfiles
        '
        Me.cmsProfiles.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuRemove})
        Me.cmsProfiles.Name = "cmsProfiles"
        Me.cmsProfiles.Size = New System.Drawing.Size(111, 26)
        '
        'mnuRemove
        '
        Me.mnuRemove.Name = "mnuRemove"
        Me.mnuRemove.ShortcutKeys = System.Windows.Forms.Keys.Delete
        Me.mnuRemove.ShowShortcutKeys = False
        Me.mnuRemove.Size = New System.Drawing.Size(110, 22)
        Me.mnuRemove.Text = "Remove"
        '
        'cmdOk
        '
        Me.cmdOk.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdOk.Location = New System.Drawing.Point(502, 492)
        Me.cmdOk.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New System.Drawing.Size(150, 44)
        Me.cmdOk.TabIndex = 11
        Me.cmdOk.Text = "&Ok"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdCancel.Location = New System.Drawing.Point(666, 492)
        Me.cmdCancel.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(150, 44)
        Me.cmdCancel.TabIndex = 13
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'lblBuildVersion
        '
        Me.lblBuildVersion.Location = New System.Drawing.Point(24, 502)
        Me.lblBuildVersion.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblBuildVersion.Name = "lblBuildVersion"
        Me.lblBuildVersion.Size = New System.Drawing.Size(320, 31)
        Me.lblBuildVersion.TabIndex = 14
        Me.lblBuildVersion.Text = "Version: X.X.XXXX.X"
        '
        'frmEdit
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(12.0!, 25.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(836, 558)
        Me.Controls.Add(Me.lblBuildVersion)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.dgvProfiles)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmEdit"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Fenrirex Desktop Authenticator Profile Editor"
        CType(Me.dgvProfiles, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cmsProfiles.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents dgvProfiles As System.Windows.Forms.DataGridView
    Friend WithEvents cmdOk As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmsProfiles As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuRemove As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ProfileName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents MatrixSize As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents RemoteSeed As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents lblBuildVersion As System.Windows.Forms.Label
End Class
