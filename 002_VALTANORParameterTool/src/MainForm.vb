#Region "Project Properties"

' Description:
' AFM-SEM Parameter Tool for Fusionscope
'
' Requirements:
'  see VALTANORParameterTool.ini
#End Region



Imports System.Text.RegularExpressions

''' <summary>
''' Main window that reads a parameter list file into a grid, reads each value from its component's
''' controller through NamedParameter, and writes user edits back. Grid row N always shows
''' _parameterList item N, because rows are added in list order and every handler indexes both with
''' the same row number. _doneLoading is False while values are being read or written in bulk, so
''' grid events raised by that work are not sent back to the controllers.
''' </summary>
Public Class MainForm

    ''' <summary>
    ''' Native entry points that restart a component's state machine, resolved from the DLLs at
    ''' first call; ReloadSMParameter catches the DllNotFoundException raised when a DLL is absent.
    ''' </summary>
    Private Declare Function fnSEMCtrl_StartStateMachine Lib "SEMClient.dll" (mode As Integer) As Integer
    Private Declare Function fnAFMCtrl_StartStateMachine Lib "AFMClient.dll" (start_mode As Integer) As Integer
    Private Declare Function fnChamberCtrl_StartStateMachine Lib "ChamberClient.dll" (start_mode As Integer) As Integer

    ' Universal parameter list
    Private _parameterList As New List(Of NamedParameter)

    ' This flag determines when to process events
    Private _doneLoading As Boolean = False
    ''' <summary>
    ''' Row and column of the last right-click on a non-header row; the context menu handlers read
    ''' them, and they stay -1 until such a click happens.
    ''' </summary>
    Private _currentRow As Integer = -1, _currentColumn As Integer = -1
    ''' <summary>
    ''' Per component: True once a read succeeded, False after the first failed read; a missing key
    ''' means the component has not been tried yet.
    ''' </summary>
    Private _stateMachineStatus As New Dictionary(Of String, Boolean)
    ''' <summary>
    ''' Used as a set of components whose error handler is enabled; LoadParameterList never clears
    ''' it, so each handler is enabled at most once per run.
    ''' </summary>
    Private _errorHandlers As New Dictionary(Of String, Boolean)
    ''' <summary>
    ''' Gets its back reference to this form in MainForm_Load.
    ''' </summary>
    Private _errorHdlr As New ErrorHandler

    Private mutex As New Threading.Mutex(False, "AFSEM_ParameterTool")

    ' Initialization
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The build number is counted as days from the base date in the code, so build 100 shows
        ' the date 100 days after it.
        Me.Text = String.Format("{0} ({1} - {2:d})", My.Application.Info.AssemblyName,
            System.Diagnostics.FileVersionInfo.GetVersionInfo(Application.ExecutablePath).FileVersion,
            New Date(2000, 1, 1).AddDays(My.Application.Info.Version.Build))

        ' Width is fixed at the designed size; height may grow from the designed size up to the
        ' screen's working area, which the row-fitting code in LoadParameterList relies on.
        Me.MinimumSize = Me.Size
        Me.MaximumSize = New Size(Me.Size.Width, My.Computer.Screen.WorkingArea.Height)

        Me._errorHdlr.mainForm = Me
    End Sub

    Private Sub MainForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' With exactly one argument that ends in .ini or .fspar, that file is loaded; any other
        ' argument, or a different count, falls back to the default file next to the executable.
        Dim cmdArgs() As String = Environment.GetCommandLineArgs
        If (cmdArgs.Length = 2) Then
            ' Cmd args[0] is always the application path and cmd args[1] is -if supplied- the optional 1st argument to the application
            If (cmdArgs.Last.EndsWith(".ini") OrElse cmdArgs.Last.EndsWith(".fspar")) Then
                ' Use supplied .ini file
                LoadParameterList(cmdArgs.Last)
            Else
                LoadIniFile()
            End If
        Else
            ' Use default .ini file
            LoadIniFile()
        End If
    End Sub

    ' Load parameter list from .ini file
    Private Sub LoadParameterList(filename As String)
        ' A missing file changes nothing, so the grid keeps whatever list was shown before.
        If IO.File.Exists(filename) Then
            ' Configure UI + initialize data structures
            Me._doneLoading = False

            ' The list, the grid rows and the connection states are reset together so that row
            ' indexes and list indexes start out matching again.
            Me._parameterList.Clear()
            Me.dg_Parameters.Rows.Clear()
            Me._stateMachineStatus.Clear()
            Me.WriteDefaultValuesToolStripMenuItem.Visible = False
            ' Shrinks the form back to its minimum so the row loop below can regrow it to fit the
            ' new list.
            Me.Size = Me.MinimumSize

            ' The match is not anchored. For "Gain= FLT,RO:1.5" the groups are key "Gain", type
            ' "FLT", ",RO" and default "1.5"; with nothing after the colon, group 4 is empty.
            Dim rexp = New Regex("([A-Za-z0-9_:]+)= *(STR|FLT|BOL|INT|U32)(,RO)?:(.+)?")
            Dim strComponent As String = ""

            ' Obtain the global settings from the INI file
            For Each line In System.IO.File.ReadAllLines(filename)
                Dim content = line

                ' Remove any comments on the line first
                If content.Contains(";") Then
                    ' Everything from the first semicolon onward is dropped, including a semicolon
                    ' inside a value, so "Key=INT:5 ; note" becomes "Key=INT:5".
                    content = content.Substring(0, content.IndexOf(";"))
                End If
                content = content.Trim

                If Not String.IsNullOrEmpty(content) Then
                    ' A "==" line becomes a header item with an empty component and type, whatever
                    ' section it appears in.
                    If content.StartsWith("==") Then
                        'Let's create a row item with no prefix, and just the key as the content
                        Me._parameterList.Add(New NamedParameter("", content.Substring(2), "", Nothing))
                    ElseIf content.StartsWith("[") Then
                        ' "[SEM]" makes the section "SEM"; a "[" line with no "]" keeps the
                        ' previous section.
                        If content.Contains("]") Then
                            strComponent = content.Substring(1, content.IndexOf("]") - 1)
                        End If
                    ElseIf {"SEM", "AFM", "Chamber", "EDX"}.Contains(strComponent) Then
                        ' Parameter lines outside the four known sections, and lines the pattern
                        ' does not match, are skipped without a message.
                        With rexp.Match(content)
                            If .Success Then
                                ' The default value stays a string taken from the file, or Nothing
                                ' when the file gives none.
                                Dim item = New NamedParameter(strComponent, .Groups(1).Value, .Groups(2).Value, If(String.IsNullOrEmpty(.Groups(4).Value),
                                                                                                                   Nothing,
                                                                                                                   .Groups(4).Value))
                                If (Not String.IsNullOrEmpty(.Groups(3).Value)) Then item.read_only = True
                                Me._parameterList.Add(item)
                            End If
                        End With
                    End If
                End If
            Next

            Dim v As Object = Nothing
            ' Now load and populate list of items
            For Each item As NamedParameter In Me._parameterList
                ' Rows are appended in list order, which keeps row index equal to list index for
                ' every handler.
                Dim row = Me.dg_Parameters.Rows(Me.dg_Parameters.Rows.Add())
                ' Header items have an empty type; their value cell is locked, and CellPainting
                ' styles them.
                If (item._dataType.Equals("")) Then
                    ' Special "header" value - lock value cell
                    row.Cells("Value").ReadOnly = True
                ElseIf (item.read_only) Then
                    row.Cells("Value").ReadOnly = True
                ElseIf (item._dataType.Equals("BOL")) Then
                    ' Only writable BOL items get a check box; a read-only BOL item keeps the text
                    ' cell.
                    Dim vCell = New DataGridViewCheckBoxCell
                    vCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    row.Cells("Value") = vCell
                End If

                ' Set rows with Control Box as Value
                row.Cells("DataType").Value = item._dataType
                row.Cells("Key").Value = item._key
                row.Cells("Component").Value = item._component
                ' The "Write Default Values" menu is shown only if at least one item has a
                ' default.
                If (Not IsNothing(item._defaultValue)) AndAlso (Not Me.WriteDefaultValuesToolStripMenuItem.Visible) Then
                    Me.WriteDefaultValuesToolStripMenuItem.Visible = True
                End If

                ' Query controller for current value
                v = Me.getValueForNamedItem(item)
                ' getValueForNamedItem always stores a status for a component it has not seen yet,
                ' so this lookup finds a key, headers' empty component included.
                If Me._stateMachineStatus(item._component) AndAlso
                    Not Me._errorHandlers.ContainsKey(item._component) Then
                    Me._errorHandlers(item._component) = True ' any/all will work
                    Me._errorHdlr.EnableErrorHandler(item._component)
                End If

                ' Check to see if we have a value
                If Not IsNothing(v) Then
                    ' Insert value if set
                    row.Cells("Value").Value = v
                End If

                ' Grows the form so all rows fit. The height is the title bar and borders (window
                ' size minus client size), plus the grid's offset below the menu and its preferred
                ' height (border, header and rows: Mono's PreferredSize of a DataGridView is not
                ' that), plus its margins. MaximumSize, the screen height, caps it (Mono's Size
                ' setter doesn't keep to it).
                Dim gridHeight As Integer = dg_Parameters.Height - dg_Parameters.ClientSize.Height + dg_Parameters.ColumnHeadersHeight + dg_Parameters.Rows.GetRowsHeight(DataGridViewElementStates.Visible)
                ' The form only grows, and only when the rows need more height than the grid has;
                ' DoEvents repaints it while the remaining values are read.
                If gridHeight > Me.dg_Parameters.Height Then
                    Me.Size = New Size(Me.Size.Width, Math.Min(Me.MaximumSize.Height, (Me.Height - Me.ClientSize.Height) + dg_Parameters.Top +
                        gridHeight +
                        dg_Parameters.Margin.Top +
                        dg_Parameters.Margin.Bottom))
                    Application.DoEvents()
                End If
            Next

            ' Edits made from now on are sent to the controllers.
            Me._doneLoading = True
        End If
    End Sub

    ' Build the default .ini file path and load it
    Private Sub LoadIniFile()
        ' Default file: the assembly name with ".ini", in the executable's folder.
        Dim path As String = My.Application.Info.DirectoryPath & "\" & My.Application.Info.AssemblyName & ".ini"
        LoadParameterList(path)
    End Sub

    ''' <summary>
    ''' Returns the value read from the controller, or Nothing. A component that has already failed
    ''' is skipped, so a missing controller costs one failed read and one message per load.
    ''' </summary>
    Private Function getValueForNamedItem(item As NamedParameter) As Object
        Dim sts As Integer
        Dim v As Object = Nothing

        If Not Me._stateMachineStatus.ContainsKey(item._component) OrElse
            Me._stateMachineStatus(item._component) Then
            sts = item.GetValue(v)
            ' Codes above VI_INVALID_PARAMETER count as a failed connection; that code and lower
            ' ones count as a reached controller.
            If sts > NamedParameter.SMStatusCodes.VI_INVALID_PARAMETER Then
                ' Only the first failure for a component records False and shows the message; a
                ' component already marked True stays True after a later failure.
                If Not Me._stateMachineStatus.ContainsKey(item._component) Then
                    ' Let the user know that the State Machine that's out of it's Init state - don't want 
                    ' to become mired down w/ retry loops and stuff
                    Me._stateMachineStatus(item._component) = False
                    MsgBox(String.Format("Failed to connect to the {0} State Machine ({1}).",
                                              item._component,
                                              [Enum].GetNames(GetType(NamedParameter.SMStatusCodes))(sts)),
                               MsgBoxStyle.Critical,
                               "Communication Error")
                End If
            Else
                Me._stateMachineStatus(item._component) = True
            End If
        End If

        Return v
    End Function

    ' Return the default data value (based upon item data type) from cell
    Private Function getEditedValueForItemAtRow(rowIndex As Integer) As Object
        ' Relies on row index equal to list index.
        Dim item = Me._parameterList.Item(rowIndex)
        ' Blank text is a format error for numeric types only; STR may be empty, and BOL text
        ' comes from the check box.
        Dim validDataFormat As Boolean = item._dataType.Equals("STR") OrElse
            item._dataType.Equals("BOL") OrElse
            Not String.IsNullOrWhiteSpace(Me.dg_Parameters.Rows(rowIndex).Cells("Value").EditedFormattedValue.ToString)
        Dim editedVal As Object = Nothing

        If (validDataFormat) Then
            ' Types with no case here leave editedVal as Nothing, so CellValidating rejects
            ' edits of those rows.
            Select Case item._dataType
                Case "BOL"
                    editedVal = Me.dg_Parameters.Rows(rowIndex).Cells("Value").EditedFormattedValue
                Case "FLT"
                    ' On a failed parse validDataFormat turns False and the function returns
                    ' Nothing, so "3.5" in an INT row or "-1" in a U32 row is rejected.
                    validDataFormat = Double.TryParse(Me.dg_Parameters.Rows(rowIndex).Cells("Value").EditedFormattedValue.ToString, editedVal)
                Case "INT"
                    validDataFormat = Integer.TryParse(Me.dg_Parameters.Rows(rowIndex).Cells("Value").EditedFormattedValue.ToString, editedVal)
                Case "U32"
                    validDataFormat = UInteger.TryParse(Me.dg_Parameters.Rows(rowIndex).Cells("Value").EditedFormattedValue.ToString, editedVal)
                Case "STR"
                    editedVal = Me.dg_Parameters.Rows(rowIndex).Cells("Value").EditedFormattedValue
            End Select
        End If

        If (validDataFormat) Then
            Return editedVal
        End If

        Return Nothing
    End Function

    Private Sub dg_Parameters_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dg_Parameters.CellValueChanged
        ' Mono commits an editor's text when it closes, even when the user changed nothing. That
        ' text is not written, so what was written or read while the editor was open stays.
        Dim editor = TryCast(Me.dg_Parameters.EditingControl, IDataGridViewEditingControl)
        ' With no editor open, or an editor that changed, or one on another row, the change is
        ' real and is written.
        If Me._doneLoading AndAlso (IsNothing(editor) OrElse editor.EditingControlValueChanged OrElse editor.EditingControlRowIndex <> e.RowIndex) Then
            Dim v = Me.getEditedValueForItemAtRow(e.RowIndex)
            If Not IsNothing(v) Then
                ' Non-STR values equal to the text "---" are not written; for STR rows that text
                ' is written like any other.
                Dim param As NamedParameter = Me._parameterList(e.RowIndex)

                ' Value has been validated for parameter data type - set value on server
                If param._dataType.Equals("STR") OrElse
                    Not v.Equals("---") Then
                    param.SetValue(v)

                    Me.dg_Parameters.InvalidateCell(e.ColumnIndex, e.RowIndex)
                End If
            End If
        End If
    End Sub

    Private Sub dg_Parameters_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs) Handles dg_Parameters.CellValidating
        ' Check-box rows and header rows are not checked here; every other type must give a
        ' non-Nothing value from getEditedValueForItemAtRow.
        If (Me._doneLoading AndAlso
            e.ColumnIndex = Me.dg_Parameters.Columns("Value").Index AndAlso
            Not Me._parameterList.Item(e.RowIndex)._dataType.Equals("BOL") AndAlso
            Not Me._parameterList.Item(e.RowIndex)._dataType.Equals("")) Then
            If (IsNothing(Me.getEditedValueForItemAtRow(e.RowIndex))) Then
                Me.dg_Parameters.Rows(e.RowIndex).Cells("Value").ErrorText = "Invalid value"

                ' Cancelling keeps the editor open and the red error mark on the cell until the
                ' text parses.
                e.Cancel = True
            Else
                Me.dg_Parameters.Rows(e.RowIndex).Cells("Value").ErrorText = String.Empty
            End If
        End If
    End Sub

    ' Catch and convert data error to invalid data - see also dg_Parameters_CellValidating
    Private Sub dg_Parameters_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles dg_Parameters.DataError
        ' Stops the grid from throwing on a value its cell cannot format; the value stays in the
        ' cell.
        e.ThrowException = False
    End Sub

    ' Handle BOL type valued cell actions
    Private Sub dg_Parameters_OnCellMouseUp(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dg_Parameters.CellMouseUp
        If (Me._doneLoading AndAlso
            e.Button = MouseButtons.Left AndAlso
            e.RowIndex >= 0 AndAlso
            e.ColumnIndex = Me.dg_Parameters.Columns("Value").Index) Then
            Dim item As NamedParameter = Me._parameterList(e.RowIndex)
            ' A read-only BOL item keeps a text cell and is never written.
            If (item._dataType.Equals("BOL") AndAlso Not item.read_only) Then
                ' Reads the check box state through the edited value, since the committed cell
                ' value may still be the one from before the click.
                Dim checkedVal As Boolean = CBool(Me.getEditedValueForItemAtRow(e.RowIndex))
                Dim cell As DataGridViewCell = Me.dg_Parameters.Rows(e.RowIndex).Cells("Value")
                ' Writes when the cell has no value yet, holds "---", or differs from the check
                ' box state, so a click that leaves the state unchanged does not write.
                If IsNothing(cell.Value) OrElse cell.Value.Equals("---") OrElse checkedVal <> cell.Value Then
                    item.SetValue(checkedVal)
                End If

                Me.dg_Parameters.InvalidateCell(e.ColumnIndex, e.RowIndex)
            End If
        End If
    End Sub

    Private Sub dg_Parameters_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles dg_Parameters.CellPainting
        ' Guards against the header row (-1) and the new-row placeholder past the end of the list.
        If e.RowIndex >= 0 AndAlso e.RowIndex < Me._parameterList.Count Then
            Dim param As NamedParameter = Me._parameterList(e.RowIndex)
            Dim cell As DataGridViewCell = Me.dg_Parameters.Rows(e.RowIndex).Cells("Value")
            If param._dataType.Equals("") Then
                e.CellStyle.Font = New Drawing.Font(e.CellStyle.Font, Drawing.FontStyle.Bold)
                e.CellStyle.BackColor = Me.dg_Parameters.GridColor
            Else
                ' A "---" value paints the key text red; items with a default instead get a bold
                ' italic key.
                If Not IsNothing(cell.Value) AndAlso cell.Value.Equals("---") AndAlso e.ColumnIndex = Me.dg_Parameters.Columns("Key").Index Then
                    e.CellStyle.ForeColor = Drawing.Color.Red
                ElseIf Not IsNothing(param._defaultValue) Then
                    If e.ColumnIndex = Me.dg_Parameters.Columns("Key").Index Then
                        e.CellStyle.Font = New Drawing.Font(e.CellStyle.Font, Drawing.FontStyle.Bold Or Drawing.FontStyle.Italic)
                    ElseIf e.ColumnIndex = Me.dg_Parameters.Columns("Value").Index Then
                        Dim isDefault = Not IsNothing(cell.Value) AndAlso cell.Value.Equals(param._defaultValue)
                        ' A value cell that differs from its default gets error text, which the
                        ' grid shows as an icon whose tooltip gives the default.
                        cell.ErrorText = IIf(isDefault, "", "Default Value is " & param._defaultValue.ToString)
                    End If
                End If
            End If
        End If
    End Sub

    ' NOT sure that this is needed - but will leave it in for now
    Private Sub dg_Parameters_SelectionChanged(sender As Object, e As EventArgs) Handles dg_Parameters.SelectionChanged
        Dim selCellCount As Integer = Me.dg_Parameters.SelectedCells.Count
        If selCellCount > 0 Then
            Dim currIndex As Integer = Me.dg_Parameters.SelectedCells(0).RowIndex
            ' Selecting a header row is undone at once, so header rows never stay selected.
            If currIndex >= 0 AndAlso currIndex < Me._parameterList.Count AndAlso
                Me._parameterList(currIndex)._dataType.Equals("") Then
                Me.dg_Parameters.ClearSelection()
            End If
        End If
    End Sub

    Private Sub OpenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles mnu_Open.Click
        'Create an instance of the open file dialog box.
        Using openFileDialog1 As New OpenFileDialog()
            With openFileDialog1
                .Title = "Please Select Parameter List File"

                ' Set the initial directory.
                .InitialDirectory = My.Computer.FileSystem.SpecialDirectories.Desktop
                ' Set the filter to parameter list files.
                .Filter = "Fusionscope Parameter Files|*.fspar|INI Files|*.ini|All Files|*"
                ' Restore the current directory to the original directory
                ' after the dialog is closed.
                .RestoreDirectory = True

                ' Call the ShowDialog method to show the dialog box.
                Dim userClickedOK As DialogResult = .ShowDialog()


                ' Process input if the user clicked OK.
                If (userClickedOK = DialogResult.OK) Then
                    ' Goes through LoadParameterList, so the previous list and grid are replaced.
                    LoadParameterList(.FileName)
                End If

            End With
        End Using
    End Sub

    Private Sub RefreshAllToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles mnu_RefreshAll.Click
        Dim itemValue As Object = Nothing

        ' Reads are written into the grid with _doneLoading off so CellValueChanged does not send
        ' them back.
        Me._doneLoading = False
        ' Clearing the states makes every component be tried again, and a failed one gets its
        ' message again.
        Me._stateMachineStatus.Clear()
        ' Now load and populate list of items for each row
        For rowIndex = 0 To Me._parameterList.Count - 1
            Dim item As NamedParameter = Me._parameterList.Item(rowIndex)

            itemValue = Me.getValueForNamedItem(item)
            If Not IsNothing(itemValue) Then
                Me.dg_Parameters.Rows(rowIndex).Cells("Value").Value = itemValue

            End If
            Application.DoEvents()
        Next
        Me._doneLoading = True
    End Sub

    Private Sub WriteDefaultValuesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WriteDefaultValuesToolStripMenuItem.Click
        ' SetValue is called here with _doneLoading off; the grid is not changed by this loop.
        Me._doneLoading = False

        ' Set each item w/ default value to default value
        For rowIndex = 0 To Me._parameterList.Count - 1
            Dim item As NamedParameter = Me._parameterList.Item(rowIndex)
            If Not IsNothing(item._defaultValue) Then
                item.SetValue(item._defaultValue)
            End If

            Application.DoEvents()
        Next

        Me._doneLoading = True
    End Sub

    Private Sub QuitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles mnu_Quit.Click
        Me.Close()
    End Sub

    Private Sub dg_Parameters_MouseClick(sender As Object, e As MouseEventArgs) Handles dg_Parameters.MouseClick
        ' Selection is cleared one cell at a time, and then the whole clicked row is selected.
        If Me._doneLoading AndAlso e.Button = MouseButtons.Right Then
            Dim hit = Me.dg_Parameters.HitTest(e.X, e.Y)
            Dim currRow = hit.RowIndex

            While Not Me.dg_Parameters.SelectedCells.Count = 0
                Me.dg_Parameters.SelectedCells(0).Selected = False
            End While
            ' Header rows and clicks outside any row get no menu, so _currentRow only ever holds a
            ' non-header row.
            If currRow >= 0 AndAlso Not Me._parameterList.Item(currRow)._dataType.Equals("") Then
                Me._currentRow = currRow
                Me._currentColumn = hit.ColumnIndex
                Me.dg_Parameters.Rows(currRow).Selected = True
                Me.menu_Context.Show(Me.dg_Parameters, e.X, e.Y)
            End If
        End If
    End Sub

    Private Sub RefreshItemToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RefreshItemToolStripMenuItem.Click
        Dim itemValue As Object = Nothing

        Me._doneLoading = False
        ' The read status is ignored here, and whatever value comes back goes into the cell.
        Me._parameterList.Item(Me._currentRow).GetValue(itemValue)

        Me.dg_Parameters.Rows(Me._currentRow).Cells("Value").Value = itemValue

        Application.DoEvents()
        Me._doneLoading = True

    End Sub

    Private Sub SetToDefaultValueToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SetToDefaultValueToolStripMenuItem.Click
        With Me._parameterList.Item(Me._currentRow)
            .SetValue(._defaultValue)
        End With
    End Sub

    Private Sub ReloadSMParametersToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReloadSMParametersToolStripMenuItem.Click
        Dim item = Me._parameterList.Item(Me._currentRow)
        ReloadSMParameter(item._component)
    End Sub

    Private Sub menu_Context_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles menu_Context.Opening
        Dim item As NamedParameter = Me._parameterList.Item(Me._currentRow)
        ' "Set to Default Value" is offered only on a writable value cell whose item has a
        ' default, and shows that default.
        If Me._currentColumn = Me.dg_Parameters.Columns("Value").Index AndAlso
            Not item.read_only AndAlso
            Not IsNothing(item._defaultValue) Then
            Me.SetToDefaultValueToolStripMenuItem.Text = "Set to Default Value (" & item._defaultValue.ToString & ")"
            Me.SetToDefaultValueToolStripMenuItem.Visible = True
        Else
            Me.SetToDefaultValueToolStripMenuItem.Visible = False
        End If

        ' Re-init is offered only from the Component column and only for SEM, AFM and Chamber
        ' rows, which match the components ReloadSMParameter starts.
        If Me._currentColumn = Me.dg_Parameters.Columns("Component").Index AndAlso
            Not item._component = "" AndAlso Not item._component = "EDX" Then
            Me.ReloadSMParametersToolStripSeparator.Visible = True
            Me.ReloadSMParametersToolStripMenuItem.Visible = True
            Me.ReloadSMParametersToolStripMenuItem.Text = "Re-Init " & item._component & " State Machine…"
        Else
            Me.ReloadSMParametersToolStripSeparator.Visible = False
            Me.ReloadSMParametersToolStripMenuItem.Visible = False
        End If
    End Sub

    Private Sub MainForm_DragEnter(sender As Object, e As DragEventArgs) Handles Me.DragEnter
        ' A drop is accepted only when loading is finished and exactly one .ini or .fspar file is
        ' dragged; the Move effect set here is what DragDrop checks.
        If Me._doneLoading AndAlso e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim files() As String = e.Data.GetData(DataFormats.FileDrop)
            If files.Length = 1 Then
                If files.First.EndsWith(".ini") OrElse files.First.EndsWith(".fspar") Then
                    e.Effect = DragDropEffects.Move
                    Return
                End If
            End If
        End If

        e.Effect = DragDropEffects.None
    End Sub

    Private Sub MainForm_DragDrop(sender As Object, e As DragEventArgs) Handles Me.DragDrop
        If e.Effect = DragDropEffects.Move Then
            Dim files() As String = e.Data.GetData(DataFormats.FileDrop)
            LoadParameterList(files.First)
        End If
    End Sub

    Friend Sub UpdateParameter(component As String, key As String, value As Object)
        ' Every row whose component and key both match is updated, so a key listed twice changes
        ' in both rows.
        Dim itemIndexes As List(Of Integer) = Enumerable.Range(0, Me._parameterList.Count).Where(Function(i)
                                                                                              Return Me._parameterList(i)._component.Equals(component) AndAlso Me._parameterList(i)._key.Equals(key)
                                                                                          End Function).ToList

        For Each i As Integer In itemIndexes
            ' While LoadParameterList is adding rows, the list is already complete but rows are
            ' not; items without a row yet are skipped.
            If (i < Me.dg_Parameters.Rows.Count) Then
                Me.dg_Parameters.Rows(i).Cells("Value").Value = value
                Me.dg_Parameters.InvalidateCell(Me.dg_Parameters.Columns("Value").Index, i)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the DLL's status for SEM, AFM and Chamber; EDX, any other name and a missing DLL
    ''' fall through to VI_UNHANDLED_EXCEPTION.
    ''' </summary>
    Private Function ReloadSMParameter(subSystem As String) As Object
        Try
            Select Case subSystem
                Case "SEM"
                    Return fnSEMCtrl_StartStateMachine(4)

                Case "AFM"
                    Return fnAFMCtrl_StartStateMachine(1)

                Case "Chamber"
                    Return fnChamberCtrl_StartStateMachine(1)

                Case "EDX"
            End Select
        Catch ex As DllNotFoundException
            MsgBox(String.Format("{0}Client.dll not found - please make sure that it is in the same directory as the application.", subSystem), MsgBoxStyle.Critical, "Client DLL Not Found")
        End Try

        Return NamedParameter.SMStatusCodes.VI_UNHANDLED_EXCEPTION
    End Function


End Class
