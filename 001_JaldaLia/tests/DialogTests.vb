''' <summary>
''' Checks two pieces of dialog behaviour that need no boards. The first test follows the version
''' selection dialog: OK needs digits in each checked text box, and firmware can be chosen only
''' while software is. The second arms its own timer before MsgBox blocks in its modal loop. The
''' timer waits for the box, records its button labels from left to right and clicks Reboot, and the
''' result shows the button still returns the result of its place.
''' </summary>
Public Class DialogTests

    <Fact>
    Public Sub VersionSelection_UpdateNeedsDigitsAndFirmwareNeedsSoftware()
        Using dlg As New BinariesUpdateVersionSelection
            dlg.Show()
            Assert.True(dlg.btn_OK.Enabled)
            Assert.False(dlg.cb_FirmwareRev.Enabled)

            dlg.cb_SoftwareRev.Checked = True
            Assert.True(dlg.txt_SoftwareRev.Enabled)
            Assert.True(dlg.cb_FirmwareRev.Enabled)
            Assert.False(dlg.btn_OK.Enabled)
            ' A letter among the digits keeps OK disabled, as an empty box does.
            dlg.txt_SoftwareRev.Text = "12a"
            Assert.False(dlg.btn_OK.Enabled)
            dlg.txt_SoftwareRev.Text = "1234"
            Assert.True(dlg.btn_OK.Enabled)

            dlg.cb_FirmwareRev.Checked = True
            Assert.False(dlg.btn_OK.Enabled)
            dlg.txt_FirmwareRev.Text = "567"
            Assert.True(dlg.btn_OK.Enabled)
            Assert.Equal("1234", dlg.txt_SoftwareRev.Text)
            Assert.Equal("567", dlg.txt_FirmwareRev.Text)

            ' Clearing software clears and disables firmware.
            dlg.cb_SoftwareRev.Checked = False
            Assert.False(dlg.cb_FirmwareRev.Checked)
            Assert.False(dlg.cb_FirmwareRev.Enabled)
            Assert.False(dlg.txt_FirmwareRev.Enabled)
            Assert.True(dlg.btn_OK.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub PatchMsgBox_RelabelsNextBoxAndKeepsResults()
        Dim seen As New List(Of String)
        Dim clicker As New Timer With {.Interval = 200}
        AddHandler clicker.Tick, Sub()
                                     Dim box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType.Name.Contains("MessageBox"))
                                     If box Is Nothing Then Exit Sub
                                     clicker.Stop()
                                     Dim buttons = box.Controls.OfType(Of Button).OrderBy(Function(b) b.Left).ToList
                                     seen.AddRange(buttons.Select(Function(b) b.Text))
                                     buttons.First(Function(b) b.Text = "Reboot").PerformClick()
                                 End Sub
        clicker.Start()

        ' PatchMsgBox runs right before MsgBox, as it requires. Both timers tick inside MsgBox's
        ' modal loop, and clicker's 200 ms interval is ten times the relabel timer's 20 ms.
        CustomMsgBox.PatchMsgBox({"Cancel", "Reboot"})
        Dim result = MsgBox("Reboot?", MsgBoxStyle.YesNo, "System Reboot")
        clicker.Dispose()

        Assert.Equal({"Cancel", "Reboot"}, seen.ToArray)
        ' Reboot sits in the second place of YesNo, so the box returns No.
        Assert.Equal(MsgBoxResult.No, result)
    End Sub

End Class
