<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BinariesUpdateVersionSelection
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
        Dim Label1 As System.Windows.Forms.Label
        Dim btn_Cancel As System.Windows.Forms.Button
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(BinariesUpdateVersionSelection))
        Me.btn_OK = New System.Windows.Forms.Button()
        Me.cb_SoftwareRev = New System.Windows.Forms.CheckBox()
        Me.cb_FirmwareRev = New System.Windows.Forms.CheckBox()
        Me.txt_SoftwareRev = New System.Windows.Forms.TextBox()
        Me.txt_FirmwareRev = New System.Windows.Forms.TextBox()
        Label1 = New System.Windows.Forms.Label()
        btn_Cancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Label1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Label1.AutoEllipsis = True
        Label1.Location = New System.Drawing.Point(13, 13)
        Label1.Margin = New System.Windows.Forms.Padding(12)
        Label1.Name = "Label1"
        Label1.Size = New System.Drawing.Size(277, 85)
        Label1.TabIndex = 0
        Label1.Text = resources.GetString("Label1.Text")
        '
        'btn_Cancel
        '
        btn_Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        btn_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        btn_Cancel.Location = New System.Drawing.Point(136, 160)
        btn_Cancel.Name = "btn_Cancel"
        btn_Cancel.Size = New System.Drawing.Size(75, 23)
        btn_Cancel.TabIndex = 4
        btn_Cancel.Text = "Cancel"
        btn_Cancel.UseVisualStyleBackColor = True
        '
        'btn_OK
        '
        Me.btn_OK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btn_OK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btn_OK.Location = New System.Drawing.Point(217, 160)
        Me.btn_OK.Name = "btn_OK"
        Me.btn_OK.Size = New System.Drawing.Size(75, 23)
        Me.btn_OK.TabIndex = 3
        Me.btn_OK.Text = "Update"
        Me.btn_OK.UseVisualStyleBackColor = True
        '
        'cb_SoftwareRev
        '
        Me.cb_SoftwareRev.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cb_SoftwareRev.AutoSize = True
        Me.cb_SoftwareRev.Location = New System.Drawing.Point(16, 107)
        Me.cb_SoftwareRev.Name = "cb_SoftwareRev"
        Me.cb_SoftwareRev.Size = New System.Drawing.Size(178, 17)
        Me.cb_SoftwareRev.TabIndex = 1
        Me.cb_SoftwareRev.Text = "Use Specific Software Revision:"
        Me.cb_SoftwareRev.UseVisualStyleBackColor = True
        '
        'cb_FirmwareRev
        '
        Me.cb_FirmwareRev.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cb_FirmwareRev.AutoSize = True
        Me.cb_FirmwareRev.Enabled = False
        Me.cb_FirmwareRev.Location = New System.Drawing.Point(16, 131)
        Me.cb_FirmwareRev.Name = "cb_FirmwareRev"
        Me.cb_FirmwareRev.Size = New System.Drawing.Size(178, 17)
        Me.cb_FirmwareRev.TabIndex = 2
        Me.cb_FirmwareRev.Text = "Use Specific Firmware Revision:"
        Me.cb_FirmwareRev.UseVisualStyleBackColor = True
        '
        'txt_SoftwareRev
        '
        Me.txt_SoftwareRev.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txt_SoftwareRev.Enabled = False
        Me.txt_SoftwareRev.Location = New System.Drawing.Point(200, 105)
        Me.txt_SoftwareRev.Name = "txt_SoftwareRev"
        Me.txt_SoftwareRev.Size = New System.Drawing.Size(89, 20)
        Me.txt_SoftwareRev.TabIndex = 5
        '
        'txt_FirmwareRev
        '
        Me.txt_FirmwareRev.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txt_FirmwareRev.Enabled = False
        Me.txt_FirmwareRev.Location = New System.Drawing.Point(200, 129)
        Me.txt_FirmwareRev.Name = "txt_FirmwareRev"
        Me.txt_FirmwareRev.Size = New System.Drawing.Size(89, 20)
        Me.txt_FirmwareRev.TabIndex = 6
        '
        'BinariesUpdateVersionSelection
        '
        Me.AcceptButton = Me.btn_OK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = btn_Cancel
        Me.ClientSize = New System.Drawing.Size(304, 195)
        Me.Controls.Add(Me.txt_FirmwareRev)
        Me.Controls.Add(Me.txt_SoftwareRev)
        Me.Controls.Add(btn_Cancel)
        Me.Controls.Add(Me.btn_OK)
        Me.Controls.Add(Me.cb_FirmwareRev)
        Me.Controls.Add(Me.cb_SoftwareRev)
        Me.Controls.Add(Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "BinariesUpdateVersionSelection"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Choose SVN Revisions"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cb_SoftwareRev As CheckBox
    Friend WithEvents cb_FirmwareRev As CheckBox
    Friend WithEvents txt_SoftwareRev As TextBox
    Friend WithEvents txt_FirmwareRev As TextBox
    Friend WithEvents btn_OK As Button
End Class
