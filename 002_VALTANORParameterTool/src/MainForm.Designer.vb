Imports System.ComponentModel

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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.dg_Parameters = New System.Windows.Forms.DataGridView()
        Me.Component = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Key = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataType = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Value = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.menu_Window = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnu_RefreshAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.WriteDefaultValuesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnu_Separator = New System.Windows.Forms.ToolStripSeparator()
        Me.mnu_Open = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnu_Quit = New System.Windows.Forms.ToolStripMenuItem()
        Me.menu_Context = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.RefreshItemToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SetToDefaultValueToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReloadSMParametersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReloadSMParametersToolStripSeparator = New System.Windows.Forms.ToolStripSeparator()
        CType(Me.dg_Parameters, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.menu_Window.SuspendLayout()
        Me.menu_Context.SuspendLayout()
        Me.SuspendLayout()
        '
        'dg_Parameters
        '
        Me.dg_Parameters.AllowUserToAddRows = False
        Me.dg_Parameters.AllowUserToDeleteRows = False
        Me.dg_Parameters.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.dg_Parameters.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.dg_Parameters.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells
        Me.dg_Parameters.BackgroundColor = System.Drawing.SystemColors.Window
        Me.dg_Parameters.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dg_Parameters.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Component, Me.Key, Me.DataType, Me.Value})
        Me.dg_Parameters.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dg_Parameters.Location = New System.Drawing.Point(0, 42)
        Me.dg_Parameters.Margin = New System.Windows.Forms.Padding(6)
        Me.dg_Parameters.MultiSelect = False
        Me.dg_Parameters.Name = "dg_Parameters"
        Me.dg_Parameters.RowHeadersVisible = False
        Me.dg_Parameters.RowHeadersWidth = 72
        Me.dg_Parameters.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dg_Parameters.Size = New System.Drawing.Size(777, 126)
        Me.dg_Parameters.TabIndex = 0
        '
        'Component
        '
        Me.Component.HeaderText = "Component"
        Me.Component.MinimumWidth = 9
        Me.Component.Name = "Component"
        Me.Component.ReadOnly = True
        Me.Component.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Component.Width = 120
        '
        'Key
        '
        Me.Key.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.Key.FillWeight = 99.0!
        Me.Key.HeaderText = "Key Name"
        Me.Key.MinimumWidth = 9
        Me.Key.Name = "Key"
        Me.Key.ReadOnly = True
        Me.Key.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Key.Width = 110
        '
        'DataType
        '
        Me.DataType.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCellsExceptHeader
        Me.DataType.HeaderText = ""
        Me.DataType.MinimumWidth = 9
        Me.DataType.Name = "DataType"
        Me.DataType.ReadOnly = True
        Me.DataType.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataType.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.DataType.Width = 9
        '
        'Value
        '
        Me.Value.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.Value.HeaderText = "Value"
        Me.Value.MinimumWidth = 9
        Me.Value.Name = "Value"
        Me.Value.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'menu_Window
        '
        Me.menu_Window.GripMargin = New System.Windows.Forms.Padding(2, 2, 0, 2)
        Me.menu_Window.ImageScalingSize = New System.Drawing.Size(28, 28)
        Me.menu_Window.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem})
        Me.menu_Window.Location = New System.Drawing.Point(0, 0)
        Me.menu_Window.Name = "menu_Window"
        Me.menu_Window.Padding = New System.Windows.Forms.Padding(11, 4, 0, 4)
        Me.menu_Window.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.menu_Window.Size = New System.Drawing.Size(777, 42)
        Me.menu_Window.TabIndex = 1
        Me.menu_Window.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnu_RefreshAll, Me.WriteDefaultValuesToolStripMenuItem, Me.mnu_Separator, Me.mnu_Open, Me.mnu_Quit})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(62, 34)
        Me.FileToolStripMenuItem.Text = "File"
        '
        'mnu_RefreshAll
        '
        Me.mnu_RefreshAll.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnu_RefreshAll.Name = "mnu_RefreshAll"
        Me.mnu_RefreshAll.ShortcutKeys = System.Windows.Forms.Keys.F5
        Me.mnu_RefreshAll.Size = New System.Drawing.Size(335, 40)
        Me.mnu_RefreshAll.Text = "Refresh All"
        '
        'WriteDefaultValuesToolStripMenuItem
        '
        Me.WriteDefaultValuesToolStripMenuItem.Name = "WriteDefaultValuesToolStripMenuItem"
        Me.WriteDefaultValuesToolStripMenuItem.Size = New System.Drawing.Size(335, 40)
        Me.WriteDefaultValuesToolStripMenuItem.Text = "Write Default Values…"
        Me.WriteDefaultValuesToolStripMenuItem.Visible = False
        '
        'mnu_Separator
        '
        Me.mnu_Separator.Name = "mnu_Separator"
        Me.mnu_Separator.Size = New System.Drawing.Size(332, 6)
        '
        'mnu_Open
        '
        Me.mnu_Open.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnu_Open.Name = "mnu_Open"
        Me.mnu_Open.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.O), System.Windows.Forms.Keys)
        Me.mnu_Open.Size = New System.Drawing.Size(335, 40)
        Me.mnu_Open.Text = "Open..."
        '
        'mnu_Quit
        '
        Me.mnu_Quit.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnu_Quit.Name = "mnu_Quit"
        Me.mnu_Quit.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Q), System.Windows.Forms.Keys)
        Me.mnu_Quit.Size = New System.Drawing.Size(335, 40)
        Me.mnu_Quit.Text = "Quit"
        '
        'menu_Context
        '
        Me.menu_Context.ImageScalingSize = New System.Drawing.Size(28, 28)
        Me.menu_Context.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.RefreshItemToolStripMenuItem, Me.SetToDefaultValueToolStripMenuItem, Me.ReloadSMParametersToolStripSeparator, Me.ReloadSMParametersToolStripMenuItem})
        Me.menu_Context.Name = "menu_Context"
        Me.menu_Context.ShowImageMargin = False
        Me.menu_Context.Size = New System.Drawing.Size(261, 156)
        '
        'RefreshItemToolStripMenuItem
        '
        Me.RefreshItemToolStripMenuItem.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.RefreshItemToolStripMenuItem.Name = "RefreshItemToolStripMenuItem"
        Me.RefreshItemToolStripMenuItem.Size = New System.Drawing.Size(260, 36)
        Me.RefreshItemToolStripMenuItem.Text = "Refresh Item"
        '
        'SetToDefaultValueToolStripMenuItem
        '
        Me.SetToDefaultValueToolStripMenuItem.Name = "SetToDefaultValueToolStripMenuItem"
        Me.SetToDefaultValueToolStripMenuItem.Size = New System.Drawing.Size(260, 36)
        Me.SetToDefaultValueToolStripMenuItem.Text = "Set to Default Value"
        '
        'ReloadSMParametersToolStripMenuItem
        '
        Me.ReloadSMParametersToolStripMenuItem.Name = "ReloadSMParametersToolStripMenuItem"
        Me.ReloadSMParametersToolStripMenuItem.Size = New System.Drawing.Size(260, 36)
        Me.ReloadSMParametersToolStripMenuItem.Text = "Re-Init State Machine"
        Me.ReloadSMParametersToolStripMenuItem.Visible = False
        '
        'ReloadSMParametersToolStripSeparator
        '
        Me.ReloadSMParametersToolStripSeparator.Name = "ReloadSMParametersToolStripSeparator"
        Me.ReloadSMParametersToolStripSeparator.Size = New System.Drawing.Size(257, 6)
        Me.ReloadSMParametersToolStripSeparator.Visible = False
        '
        'MainForm
        '
        Me.AllowDrop = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(11.0!, 24.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(777, 168)
        Me.Controls.Add(Me.dg_Parameters)
        Me.Controls.Add(Me.menu_Window)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.menu_Window
        Me.Margin = New System.Windows.Forms.Padding(6)
        Me.Name = "MainForm"
        CType(Me.dg_Parameters, System.ComponentModel.ISupportInitialize).EndInit()
        Me.menu_Window.ResumeLayout(False)
        Me.menu_Window.PerformLayout()
        Me.menu_Context.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents dg_Parameters As DataGridView
    Friend WithEvents menu_Context As ContextMenuStrip
    Friend WithEvents RefreshItemToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents menu_Window As MenuStrip
    Friend WithEvents FileToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents mnu_RefreshAll As ToolStripMenuItem
    Friend WithEvents mnu_Quit As ToolStripMenuItem
    Friend WithEvents mnu_Open As ToolStripMenuItem
    Friend WithEvents mnu_Separator As ToolStripSeparator
    Friend WithEvents SetToDefaultValueToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents WriteDefaultValuesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Component As DataGridViewTextBoxColumn
    Friend WithEvents Key As DataGridViewTextBoxColumn
    Friend WithEvents DataType As DataGridViewTextBoxColumn
    Friend WithEvents Value As DataGridViewTextBoxColumn
    Friend WithEvents ReloadSMParametersToolStripSeparator As ToolStripSeparator
    Friend WithEvents ReloadSMParametersToolStripMenuItem As ToolStripMenuItem
End Class
