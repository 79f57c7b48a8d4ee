<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.btnScan = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ttStatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ttFiller = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ttProgressBar = New System.Windows.Forms.ToolStripProgressBar()
        Me.dgBoardList = New System.Windows.Forms.DataGridView()
        Me.ipAddress = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.IPv6 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.macID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.boardType = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.build = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.canUpdate = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.versionInfo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.hwVersions = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.fwVersions = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnUpgrade = New System.Windows.Forms.Button()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.btnVersions = New System.Windows.Forms.Button()
        Me.bgw_ScanForBoards = New System.ComponentModel.BackgroundWorker()
        Me.bgw_Update = New System.ComponentModel.BackgroundWorker()
        Me.ctxtMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ctxtMenu_Copy = New System.Windows.Forms.ToolStripMenuItem()
        Me.ctxtMenu_SSH = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ctxtMenu_Update = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.ctxtMenu_Reboot = New System.Windows.Forms.ToolStripMenuItem()
        Me.bgw_GetBoardInfo = New System.ComponentModel.BackgroundWorker()
        Me.bgw_Reboot = New System.ComponentModel.BackgroundWorker()
        Me.bgw_UpdateBinaries = New System.ComponentModel.BackgroundWorker()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.StatusStrip1.SuspendLayout()
        CType(Me.dgBoardList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ctxtMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnScan
        '
        Me.btnScan.Location = New System.Drawing.Point(22, 22)
        Me.btnScan.Margin = New System.Windows.Forms.Padding(6)
        Me.btnScan.Name = "btnScan"
        Me.btnScan.Size = New System.Drawing.Size(158, 42)
        Me.btnScan.TabIndex = 0
        Me.btnScan.Text = "Scan Network"
        Me.btnScan.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(24, 78)
        Me.Label1.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(0, 25)
        Me.Label1.TabIndex = 1
        '
        'StatusStrip1
        '
        Me.StatusStrip1.ImageScalingSize = New System.Drawing.Size(28, 28)
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ttStatusLabel, Me.ttFiller, Me.ttProgressBar})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 142)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Padding = New System.Windows.Forms.Padding(2, 0, 26, 0)
        Me.StatusStrip1.Size = New System.Drawing.Size(858, 39)
        Me.StatusStrip1.SizingGrip = False
        Me.StatusStrip1.TabIndex = 2
        '
        'ttStatusLabel
        '
        Me.ttStatusLabel.Name = "ttStatusLabel"
        Me.ttStatusLabel.Size = New System.Drawing.Size(0, 30)
        '
        'ttFiller
        '
        Me.ttFiller.Name = "ttFiller"
        Me.ttFiller.Size = New System.Drawing.Size(830, 30)
        Me.ttFiller.Spring = True
        Me.ttFiller.Text = " "
        '
        'ttProgressBar
        '
        Me.ttProgressBar.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.ttProgressBar.Name = "ttProgressBar"
        Me.ttProgressBar.Padding = New System.Windows.Forms.Padding(0, 11, 0, 12)
        Me.ttProgressBar.Size = New System.Drawing.Size(220, 29)
        Me.ttProgressBar.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.ttProgressBar.Visible = False
        '
        'dgBoardList
        '
        Me.dgBoardList.AllowUserToAddRows = False
        Me.dgBoardList.AllowUserToDeleteRows = False
        Me.dgBoardList.AllowUserToResizeRows = False
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.ControlLight
        Me.dgBoardList.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle4
        Me.dgBoardList.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.dgBoardList.BackgroundColor = System.Drawing.SystemColors.Control
        Me.dgBoardList.BorderStyle = System.Windows.Forms.BorderStyle.None
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle5.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgBoardList.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle5
        Me.dgBoardList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgBoardList.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ipAddress, Me.IPv6, Me.macID, Me.boardType, Me.build, Me.canUpdate, Me.versionInfo, Me.hwVersions, Me.fwVersions})
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgBoardList.DefaultCellStyle = DataGridViewCellStyle6
        Me.dgBoardList.Location = New System.Drawing.Point(-2, 78)
        Me.dgBoardList.Margin = New System.Windows.Forms.Padding(0)
        Me.dgBoardList.MultiSelect = False
        Me.dgBoardList.Name = "dgBoardList"
        Me.dgBoardList.ReadOnly = True
        Me.dgBoardList.RowHeadersVisible = False
        Me.dgBoardList.RowHeadersWidth = 72
        Me.dgBoardList.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.dgBoardList.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.dgBoardList.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgBoardList.Size = New System.Drawing.Size(860, 76)
        Me.dgBoardList.TabIndex = 5
        Me.dgBoardList.Visible = False
        '
        'ipAddress
        '
        Me.ipAddress.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.ipAddress.HeaderText = "IPv4 Address"
        Me.ipAddress.MinimumWidth = 80
        Me.ipAddress.Name = "ipAddress"
        Me.ipAddress.ReadOnly = True
        Me.ipAddress.Width = 170
        '
        'IPv6
        '
        Me.IPv6.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.IPv6.HeaderText = "IPv6 Address"
        Me.IPv6.MinimumWidth = 80
        Me.IPv6.Name = "IPv6"
        Me.IPv6.ReadOnly = True
        Me.IPv6.Width = 170
        '
        'macID
        '
        Me.macID.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.macID.HeaderText = "HW Address"
        Me.macID.MinimumWidth = 100
        Me.macID.Name = "macID"
        Me.macID.ReadOnly = True
        Me.macID.Width = 165
        '
        'boardType
        '
        Me.boardType.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.boardType.HeaderText = "Board"
        Me.boardType.MinimumWidth = 100
        Me.boardType.Name = "boardType"
        Me.boardType.ReadOnly = True
        Me.boardType.Width = 105
        '
        'build
        '
        Me.build.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.build.HeaderText = "SVN Rev"
        Me.build.MinimumWidth = 72
        Me.build.Name = "build"
        Me.build.ReadOnly = True
        Me.build.Width = 134
        '
        'canUpdate
        '
        Me.canUpdate.HeaderText = "canUpdate"
        Me.canUpdate.MinimumWidth = 9
        Me.canUpdate.Name = "canUpdate"
        Me.canUpdate.ReadOnly = True
        Me.canUpdate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.canUpdate.Visible = False
        Me.canUpdate.Width = 9
        '
        'versionInfo
        '
        Me.versionInfo.HeaderText = "SW Versions"
        Me.versionInfo.MinimumWidth = 9
        Me.versionInfo.Name = "versionInfo"
        Me.versionInfo.ReadOnly = True
        Me.versionInfo.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.versionInfo.Visible = False
        Me.versionInfo.Width = 9
        '
        'hwVersions
        '
        Me.hwVersions.HeaderText = "HW Versions"
        Me.hwVersions.MinimumWidth = 9
        Me.hwVersions.Name = "hwVersions"
        Me.hwVersions.ReadOnly = True
        Me.hwVersions.Visible = False
        Me.hwVersions.Width = 175
        '
        'fwVersions
        '
        Me.fwVersions.HeaderText = "FW Versions"
        Me.fwVersions.MinimumWidth = 9
        Me.fwVersions.Name = "fwVersions"
        Me.fwVersions.ReadOnly = True
        Me.fwVersions.Visible = False
        Me.fwVersions.Width = 175
        '
        'btnUpgrade
        '
        Me.btnUpgrade.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnUpgrade.Location = New System.Drawing.Point(664, 22)
        Me.btnUpgrade.Margin = New System.Windows.Forms.Padding(6)
        Me.btnUpgrade.Name = "btnUpgrade"
        Me.btnUpgrade.Size = New System.Drawing.Size(171, 42)
        Me.btnUpgrade.TabIndex = 6
        Me.btnUpgrade.Text = "Upgrade System"
        Me.btnUpgrade.UseVisualStyleBackColor = True
        Me.btnUpgrade.Visible = False
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.Filter = "Filesystem Images|rootfs.ext2.gz"
        Me.OpenFileDialog1.Title = "Please select the Filesystem Image for the Update"
        '
        'btnVersions
        '
        Me.btnVersions.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.btnVersions.Location = New System.Drawing.Point(354, 22)
        Me.btnVersions.Margin = New System.Windows.Forms.Padding(6)
        Me.btnVersions.Name = "btnVersions"
        Me.btnVersions.Size = New System.Drawing.Size(138, 42)
        Me.btnVersions.TabIndex = 7
        Me.btnVersions.Text = "Version Info"
        Me.btnVersions.UseVisualStyleBackColor = True
        Me.btnVersions.Visible = False
        '
        'bgw_ScanForBoards
        '
        Me.bgw_ScanForBoards.WorkerSupportsCancellation = True
        '
        'bgw_Update
        '
        '
        'ctxtMenu
        '
        Me.ctxtMenu.ImageScalingSize = New System.Drawing.Size(28, 28)
        Me.ctxtMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ctxtMenu_Copy, Me.ctxtMenu_SSH, Me.ToolStripSeparator1, Me.ctxtMenu_Update, Me.ToolStripSeparator2, Me.ctxtMenu_Reboot})
        Me.ctxtMenu.Name = "ContextMenuStrip1"
        Me.ctxtMenu.ShowImageMargin = False
        Me.ctxtMenu.Size = New System.Drawing.Size(321, 160)
        '
        'ctxtMenu_Copy
        '
        Me.ctxtMenu_Copy.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ctxtMenu_Copy.Name = "ctxtMenu_Copy"
        Me.ctxtMenu_Copy.Size = New System.Drawing.Size(320, 36)
        Me.ctxtMenu_Copy.Text = "Copy '…' to Clipboard"
        '
        'ctxtMenu_SSH
        '
        Me.ctxtMenu_SSH.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ctxtMenu_SSH.Name = "ctxtMenu_SSH"
        Me.ctxtMenu_SSH.Size = New System.Drawing.Size(320, 36)
        Me.ctxtMenu_SSH.Text = "Open SSH Shell for Device…"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(317, 6)
        '
        'ctxtMenu_Update
        '
        Me.ctxtMenu_Update.Name = "ctxtMenu_Update"
        Me.ctxtMenu_Update.Size = New System.Drawing.Size(320, 36)
        Me.ctxtMenu_Update.Text = "Update Info"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(317, 6)
        '
        'ctxtMenu_Reboot
        '
        Me.ctxtMenu_Reboot.Name = "ctxtMenu_Reboot"
        Me.ctxtMenu_Reboot.Size = New System.Drawing.Size(320, 36)
        Me.ctxtMenu_Reboot.Text = "Reboot…"
        '
        'bgw_GetBoardInfo
        '
        '
        'bgw_Reboot
        '
        '
        'bgw_UpdateBinaries
        '
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(11.0!, 24.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(858, 181)
        Me.Controls.Add(Me.btnVersions)
        Me.Controls.Add(Me.btnUpgrade)
        Me.Controls.Add(Me.dgBoardList)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnScan)
        Me.Margin = New System.Windows.Forms.Padding(6)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(860, 191)
        Me.Name = "MainForm"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        CType(Me.dgBoardList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ctxtMenu.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btnScan As Button
    Friend WithEvents Button2 As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents ttProgressBar As ToolStripProgressBar
    Friend WithEvents ttStatusLabel As ToolStripStatusLabel
    Friend WithEvents dgBoardList As DataGridView
    Friend WithEvents btnUpgrade As Button
    Friend WithEvents OpenFileDialog1 As OpenFileDialog
    Friend WithEvents btnVersions As Button
    Friend WithEvents ttFiller As ToolStripStatusLabel
    Friend WithEvents bgw_ScanForBoards As System.ComponentModel.BackgroundWorker
    Friend WithEvents bgw_Update As System.ComponentModel.BackgroundWorker
    Friend WithEvents ctxtMenu As ContextMenuStrip
    Friend WithEvents ctxtMenu_Copy As ToolStripMenuItem
    Friend WithEvents bgw_GetBoardInfo As System.ComponentModel.BackgroundWorker
    Friend WithEvents ctxtMenu_SSH As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents ctxtMenu_Update As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents ctxtMenu_Reboot As ToolStripMenuItem
    Friend WithEvents bgw_Reboot As System.ComponentModel.BackgroundWorker
    Friend WithEvents bgw_UpdateBinaries As System.ComponentModel.BackgroundWorker
    Friend WithEvents ipAddress As DataGridViewTextBoxColumn
    Friend WithEvents IPv6 As DataGridViewTextBoxColumn
    Friend WithEvents macID As DataGridViewTextBoxColumn
    Friend WithEvents boardType As DataGridViewTextBoxColumn
    Friend WithEvents build As DataGridViewTextBoxColumn
    Friend WithEvents canUpdate As DataGridViewCheckBoxColumn
    Friend WithEvents versionInfo As DataGridViewTextBoxColumn
    Friend WithEvents hwVersions As DataGridViewTextBoxColumn
    Friend WithEvents fwVersions As DataGridViewTextBoxColumn
    Friend WithEvents ToolTip1 As ToolTip
End Class
