Imports System.IO

Public Class ParameterToolTests

    Private Shared Function RowOf(form As MainForm, key As String) As DataGridViewRow
        ' First throws InvalidOperationException when no row has that key, which fails the test at
        ' the lookup.
        Return form.dg_Parameters.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells("Key").Value = key)
    End Function

    Private Shared Function Value(form As MainForm, key As String) As Object
        ' The raw cell value is returned, so callers compare it with typed values such as 1000.0
        ' or True, or with "---".
        Return RowOf(form, key).Cells("Value").Value
    End Function

    <Fact>
    Public Sub LoadParameterList_ParsesFileIntoRows()
        Using h As New Harness, form As New MainForm
            ' The list takes the temp store copy's name with another extension, so each test gets
            ' its own list file.
            Dim list = Path.ChangeExtension(h.Store, ".fspar")
            ' The lines cover a comment, a section, a "==" heading, entries with and without
            ' ",RO", a line without "=", an unknown section, a header missing its "]" and an EDX
            ' entry.
            File.WriteAllLines(list, {"; comment", "[SEM]", "==Beam", "BeamVoltage= FLT:5 ; volts", "SerialNumber= U32,RO:",
                                      "BlankingEnabled= BOL:", "not a parameter", "[Other]", "Ignored= INT:1", "[AFM", "StillOther= INT:", "[EDX]", "Missing= INT:"})
            Harness.Run(form, "LoadParameterList", list)
            Dim rows = form.dg_Parameters.Rows.Cast(Of DataGridViewRow).ToList

            ' The heading becomes a row with no component or type. The entries of [Other] and of
            ' the unclosed [AFM are dropped, as are the comment and the free text.
            Assert.Equal({"Beam", "BeamVoltage", "SerialNumber", "BlankingEnabled", "Missing"}, rows.Select(Function(r) CStr(r.Cells("Key").Value)).ToArray)
            Assert.Equal({"", "SEM", "SEM", "SEM", "EDX"}, rows.Select(Function(r) CStr(r.Cells("Component").Value)).ToArray)
            Assert.Equal({"", "FLT", "U32", "BOL", "INT"}, rows.Select(Function(r) CStr(r.Cells("DataType").Value)).ToArray)
            ' The heading row and the ",RO" entry get read-only Value cells.
            Assert.True(rows(0).Cells("Value").ReadOnly)
            Assert.True(rows(2).Cells("Value").ReadOnly)
            Assert.IsType(Of DataGridViewCheckBoxCell)(rows(3).Cells("Value"))
            ' 10.0 is read from the store copy, not taken from the 5 after the colon. SerialNumber
            ' comes back as a UInteger, matching U32.
            Assert.Equal(10.0, rows(1).Cells("Value").Value)
            Assert.Equal(40021UI, rows(2).Cells("Value").Value)
            Assert.Equal(False, rows(3).Cells("Value").Value)
            ' Missing, the EDX entry, shows "---", the text the status tests get when no value can
            ' be read.
            Assert.Equal("---", rows(4).Cells("Value").Value)
            Assert.True(form.WriteDefaultValuesToolStripMenuItem.Available)
        End Using
    End Sub

    <Fact>
    Public Sub NamedParameter_SetThenGetRoundTripsEachType()
        Using h As New Harness
            For Each c In {New With {.Key = "BlankingEnabled", .Type = "BOL", .Value = CObj(True)},
                           New With {.Key = "BeamVoltage", .Type = "FLT", .Value = CObj(12.25)},
                           New With {.Key = "ScanLines", .Type = "INT", .Value = CObj(1024)},
                           New With {.Key = "SerialNumber", .Type = "U32", .Value = CObj(40022UI)},
                           New With {.Key = "Detector", .Type = "STR", .Value = CObj("Bäckscatter")}}
                ' Each case writes with SetValue and reads back with GetValue, and both must
                ' return 0. The value must keep its type, so 40022UI stays a UInteger and the STR
                ' keeps its non-ASCII letter.
                Dim p As New NamedParameter("SEM", c.Key, c.Type)
                Assert.Equal(0, p.SetValue(c.Value))
                Dim v As Object = Nothing
                Assert.Equal(0, p.GetValue(v))
                Assert.Equal(c.Value, v)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub NamedParameter_StatusPaths()
        Using h As New Harness
            Dim v As Object = Nothing
            ' For an unknown key, the fourth constructor argument comes back as the value, 2.5 as
            ' a number. Without it, and when the state machine is not running, the value is "---".
            Assert.Equal(NamedParameter.SMStatusCodes.VI_INVALID_PARAMETER, CType(New NamedParameter("SEM", "NoSuchKey", "FLT", "2.5").GetValue(v), NamedParameter.SMStatusCodes))
            Assert.Equal(2.5, v)
            Assert.Equal(NamedParameter.SMStatusCodes.VI_INVALID_PARAMETER, CType(New NamedParameter("SEM", "NoSuchKey", "INT").GetValue(v), NamedParameter.SMStatusCodes))
            Assert.Equal("---", v)
            Assert.Equal(NamedParameter.SMStatusCodes.VI_STATE_ENGINE_NOT_RUNNING, CType(New NamedParameter("Chamber", "VentPressure", "FLT", "900").GetValue(v), NamedParameter.SMStatusCodes))
            Assert.Equal("---", v)
            ' The store holds an INT: 002 refuses it as FLT and leaves the value as it was.
            v = Nothing
            ' v held "---" from the Chamber call until it was reset, so Null here can only mean
            ' GetValue did not assign it.
            Assert.Equal(NamedParameter.SMStatusCodes.VI_FAIL, CType(New NamedParameter("SEM", "ScanLines", "FLT").GetValue(v), NamedParameter.SMStatusCodes))
            Assert.Null(v)
        End Using
    End Sub

    <Fact>
    Public Sub Start_ReadsDefaultListAndReportsStoppedComponentOnce()
        Using h As New Harness, form As New MainForm
            form.Show()
            ' The Chamber state machine is stopped in the sample, and the start must give exactly
            ' one Communication Error box, which the Harness timer records and closes.
            Assert.Equal(1, h.Titles.Where(Function(t) t = "Communication Error").Count)
            ' VentPressure belongs to Chamber and shows "---". Detector, a SEM value, reads InLens
            ' from the store.
            Assert.Equal("---", Value(form, "VentPressure"))
            Assert.Equal("InLens", Value(form, "Detector"))
            ' The window has grown to show every row.
            Assert.Equal(form.dg_Parameters.Rows.Count, form.dg_Parameters.DisplayedRowCount(False))
        End Using
    End Sub

    <Fact>
    Public Sub EditsAreWrittenAndBadTextOrReadOnlyIsRefused()
        Using h As New Harness, form As New MainForm
            form.Show()
            Dim row = RowOf(form, "ScanLines")
            ' The cell is assigned directly, with no editor, and the store copy must hold the new
            ' text right afterwards.
            row.Cells("Value").Value = "2048"
            Assert.Equal("2048", h.Stored("SEM", "ScanLines"))

            ' DataGridViewCellValidatingEventArgs has no public constructor, so it is built by
            ' reflection from the column index, the row index and the proposed text.
            Dim args = CType(Activator.CreateInstance(GetType(DataGridViewCellValidatingEventArgs), Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic, Nothing,
                                            {form.dg_Parameters.Columns("Value").Index, row.Index, CObj("many")}, Nothing), DataGridViewCellValidatingEventArgs)
            ' The cell already holds the bad text when the handler runs. The handler must cancel,
            ' set the error text and leave 2048 in the store.
            row.Cells("Value").Value = "many"
            Harness.Run(form, "dg_Parameters_CellValidating", form.dg_Parameters, args)
            Assert.True(args.Cancel)
            Assert.Equal("Invalid value", row.Cells("Value").ErrorText)
            Assert.Equal("2048", h.Stored("SEM", "ScanLines"))

            Dim list = Path.ChangeExtension(h.Store, ".ini")
            ' Loading this list replaces the grid. Row 0 is SerialNumber without RO, so it is
            ' editable, and row 1 is a read-only flag with no store entry.
            File.WriteAllLines(list, {"[SEM]", "SerialNumber= U32:", "NoSuchFlag= BOL,RO:"})
            Harness.Run(form, "LoadParameterList", list)
            form.dg_Parameters.Rows(0).Cells("Value").Value = "40030"
            Assert.Equal("40030", h.Stored("SEM", "SerialNumber"))
            ' A left click on the read-only flag, which shows "---", changes nothing.
            Harness.Run(form, "dg_Parameters_OnCellMouseUp", form.dg_Parameters, New DataGridViewCellMouseEventArgs(form.dg_Parameters.Columns("Value").Index, 1, 5, 5, New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)))
            Assert.Equal("---", form.dg_Parameters.Rows(1).Cells("Value").Value)
        End Using
    End Sub

    <Fact>
    Public Sub WriteDefaultValues_WritesEveryDefault()
        Using h As New Harness, form As New MainForm
            form.Show()
            ' The store copy must then hold the default of each parameter, such as 5 for
            ' BeamVoltage.
            form.WriteDefaultValuesToolStripMenuItem.PerformClick()
            Assert.Equal("5", h.Stored("SEM", "BeamVoltage"))
            Assert.Equal("SE", h.Stored("SEM", "Detector"))
            Assert.Equal("512", h.Stored("SEM", "ScanLines"))
            Assert.Equal("40021", h.Stored("SEM", "SerialNumber"))

            ' An editor left open on a Value cell, its text unchanged, writes nothing when it closes.
            h.SetStored("SEM", "BeamVoltage", "7.75")
            form.mnu_RefreshAll.PerformClick()
            ' BeginEdit returns True only if an editor opened, and the defaults are written while
            ' it is still open.
            form.dg_Parameters.CurrentCell = RowOf(form, "BeamVoltage").Cells("Value")
            Assert.True(form.dg_Parameters.BeginEdit(False))
            form.WriteDefaultValuesToolStripMenuItem.PerformClick()
            form.dg_Parameters.CurrentCell = RowOf(form, "LiveTime").Cells("Value")
            ' Moving the current cell ends the edit. The store keeps the default 5, not the 7.75
            ' the editor still showed.
            Assert.False(form.dg_Parameters.IsCurrentCellInEditMode)
            Assert.Equal("5", h.Stored("SEM", "BeamVoltage"))
            ' Text that the user types is still written when the editor closes.
            form.dg_Parameters.CurrentCell = RowOf(form, "BeamVoltage").Cells("Value")
            form.dg_Parameters.BeginEdit(False)
            ' The editor's text is set as typing would set it, and moving the current cell commits
            ' 6 to the store.
            form.dg_Parameters.EditingControl.Text = "6"
            form.dg_Parameters.CurrentCell = RowOf(form, "LiveTime").Cells("Value")
            Assert.Equal("6", h.Stored("SEM", "BeamVoltage"))
        End Using
    End Sub

    <Fact>
    Public Sub ReInit_StartsStateMachineAndRefreshAllReadsIt()
        Using h As New Harness, form As New MainForm
            form.Show()
            ' After the reload, Refresh All must read Chamber's values as typed values, 1000.0 and
            ' True, instead of "---".
            Harness.Run(form, "ReloadSMParameter", "Chamber")
            form.mnu_RefreshAll.PerformClick()
            Assert.Equal(1000.0, Value(form, "VentPressure"))
            Assert.Equal(True, Value(form, "DoorInterlock"))
        End Using
    End Sub

    <Fact>
    Public Sub OutOfRangeValue_ComesBackClampedThroughErrorHandler()
        Using h As New Harness, form As New MainForm
            form.Show()
            Dim row = RowOf(form, "BeamVoltage")
            ' 99 is out of range for BeamVoltage. The clamped 30 comes back later as a Key=value
            ' report, so WaitFor polls until the cell shows it before the store is checked too.
            row.Cells("Value").Value = "99"
            Harness.WaitFor(Function() CStr(row.Cells("Value").Value) = "30")
            Assert.Equal("30", CStr(row.Cells("Value").Value))
            Assert.Equal("30", h.Stored("SEM", "BeamVoltage"))
        End Using
    End Sub

    <Fact>
    Public Sub ContextMenu_SetsDefaultAndRefreshesItem()
        Using h As New Harness, form As New MainForm
            form.Show()
            Dim row = RowOf(form, "Detector")
            ' The two fields are set directly, in place of a right click, to Detector's row and
            ' the Value column, which the Opening handler then reads.
            form.GetType.GetField("_currentRow", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(form, row.Index)
            form.GetType.GetField("_currentColumn", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(form, form.dg_Parameters.Columns("Value").Index)
            Harness.Run(form, "menu_Context_Opening", form.menu_Context, New ComponentModel.CancelEventArgs)
            ' The item's text must carry Detector's default, SE, in parentheses.
            Assert.Equal("Set to Default Value (SE)", form.SetToDefaultValueToolStripMenuItem.Text)

            form.SetToDefaultValueToolStripMenuItem.PerformClick()
            Assert.Equal("SE", h.Stored("SEM", "Detector"))
            ' The store holds SE, but the row keeps InLens until Refresh Item reads the value
            ' again.
            Assert.Equal("InLens", row.Cells("Value").Value)
            form.RefreshItemToolStripMenuItem.PerformClick()
            Assert.Equal("SE", row.Cells("Value").Value)
        End Using
    End Sub

    <Fact>
    Public Sub Drop_TakesOneListFileOnly()
        Using h As New Harness, form As New MainForm
            form.Show()
            Dim list = Path.ChangeExtension(h.Store, ".ini")
            File.WriteAllLines(list, {"[AFM]", "SetPoint= FLT:"})
            ' Each call builds drag args holding a FileDrop of the given paths, with all effects
            ' allowed and none chosen yet.
            Dim drag = Function(files As String()) New DragEventArgs(New DataObject(DataFormats.FileDrop, files), 0, 0, 0, DragDropEffects.All, DragDropEffects.None)
            ' Two refusals: the same list twice, so more than one file, and a .txt path. Both must
            ' leave Effect at None.
            For Each refused In {({list, list}), ({Path.ChangeExtension(list, ".txt")})}
                Dim e = drag(refused)
                Harness.Run(form, "MainForm_DragEnter", form, e)
                Assert.Equal(DragDropEffects.None, e.Effect)
            Next
            Dim accepted = drag({list})
            Harness.Run(form, "MainForm_DragEnter", form, accepted)
            Assert.Equal(DragDropEffects.Move, accepted.Effect)
            Harness.Run(form, "MainForm_DragDrop", form, accepted)
            ' The dropped list has one AFM entry, so the grid holds only that row, and its value
            ' is read as 0.5.
            Assert.Equal(1, form.dg_Parameters.Rows.Count)
            Assert.Equal(0.5, form.dg_Parameters.Rows(0).Cells("Value").Value)
        End Using
    End Sub

End Class
