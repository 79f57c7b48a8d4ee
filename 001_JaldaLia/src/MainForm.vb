' Finds controller boards on the PC's local IPv4 subnets, lists them in a grid, and upgrades,
' reboots or queries them over SSH. A scan pings every host of each adapter's subnet, reads the
' ARP table for the configured MAC prefix, and fills one grid row per board from
' GetBuildInformation; the button and menu handlers then act on the selected row. Long work runs
' on BackgroundWorkers while the UI thread sleeps in 100 ms steps and calls Application.DoEvents,
' which lets the workers' Invoke calls to the marshalling helpers run. Shared fields carry state
' between steps: networkAdapterInfo maps subnets to IPv6 scope ids, currentIP names the board
' being upgraded, and ipUpdated tells whether the last refresh moved a board's IPv4 address.
Imports System.ComponentModel
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading

Public Class MainForm

    ''' <summary>
    ''' Account for every SSH and SFTP session in this form and for the ssh.exe console opened from
    ''' the context menu. PASSWORD authenticates it. ROOT_PWD is typed into interactive shells after
    ''' su, so root commands here go through ShellStreams, while RunCommand runs as this account.
    ''' </summary>
    Private Const USERNAME As String = "uscope"
    Private Const PASSWORD As String = "<PASSWORD>"
    Private Const ROOT_PWD As String = "<ROOT_PASSWORD>"
    ''' <summary>
    ''' MAC prefix that marks a device as a board. The ARP scan looks for it with its colons turned
    ''' into dashes, which is how arp -a prints MACs. CellPainting compares the lowercased macID
    ''' cell against it as written and draws rows that differ in red.
    ''' </summary>
    Private Const BOUNDARY_DEVICES_MAC As String = "00:19:b8:"

    ''' <summary>
    ''' Address the upgrade workers connect to. btnUpgrade_Click sets it before it starts bgw_Update
    ''' or bgw_UpdateBinaries, and those workers read it at the start and again for the final
    ''' GetBuildInformation refresh, so it must not change while they run.
    ''' </summary>
    Private currentIP As String
    ''' <summary>
    ''' Set by updateBoardInfo to True when a refreshed board reports a different IPv4 address than
    ''' its row showed. Workers read it right after they call updateBoardInfo; the Invoke there is
    ''' synchronous, so the value already belongs to that refresh.
    ''' </summary>
    Private ipUpdated As Boolean

    ''' <summary>
    ''' Result of one ping at startup. When it is False, upgrading never offers the binaries-only
    ''' choice and always takes the image path.
    ''' </summary>
    Private svnServerAvailable As Boolean
    ''' <summary>
    ''' One entry per usable adapter: item 0 is its IPv4 address and item 1 is the scope id of its
    ''' IPv6 link-local address. It is filled in MainForm_Shown and again at each scan. ResetUI
    ''' enables scanning only when the list has entries, and GetAdapterNumberForAddress maps a
    ''' board's subnet to a scope through it.
    ''' </summary>
    Private networkAdapterInfo As List(Of List(Of String))

    '############################################################################################
    '## Mutex initiated control of application instances
    '############################################################################################
    Private instanceMutex As New Threading.Mutex(False, "AFSEM_SOM_UTILITY")

    ''' <summary>
    ''' Prompt detector for ShellStream.Expect. In multiline mode it matches a line ending in $, #,
    ''' &gt; or : followed by at most one space, which covers both the shell prompt and su's
    ''' "Password:" request. Each command's output is therefore read up to the next prompt.
    ''' </summary>
    Private resultRx As Regex = New Regex("[$#>:] ?$", RegexOptions.Multiline)


    Private Delegate Sub CopyTextToClipboardCallback(ByVal [text] As String)
    ''' <summary>
    ''' Clipboard calls need an STA thread, but BackgroundWorker.DoWork runs on a thread-pool
    ''' thread. bgw_Update therefore reaches the clipboard only through this method, which marshals
    ''' to the UI thread and blocks until the text is set.
    ''' </summary>
    Private Sub CopyTextToClipboard(ByVal [text] As String)

        ' InvokeRequired required compares the thread ID of the calling thread to
        ' the thread ID of the creating thread.
        ' If these threads are different, it returns true.
        If Me.InvokeRequired Then
            Dim d As New CopyTextToClipboardCallback(AddressOf CopyTextToClipboard)
            Me.Invoke(d, New Object() {[text]})
        Else
            Clipboard.SetText([text])
        End If
    End Sub


    Private Delegate Function ShowMessageCallback(ByVal msg As String, ByVal options As MsgBoxStyle, ByVal title As String, ByVal buttonNames As String()) As MsgBoxResult
    ''' <summary>
    ''' Shows a message box on the UI thread and returns the pressed button; a worker that calls it
    ''' waits in Invoke until the user answers. buttonNames are passed to CustomMsgBox.PatchMsgBox
    ''' first. Callers treat the second name of a Yes/No box as MsgBoxResult.No, for example "Copy"
    ''' or "Show Log".
    ''' </summary>
    Private Function ShowMessage(msg As String, Optional options As MsgBoxStyle = 0, Optional title As String = "", Optional buttonNames As String() = Nothing) As MsgBoxResult

        ' InvokeRequired required compares the thread ID of the calling thread to
        ' the thread ID of the creating thread.
        ' If these threads are different, it returns true.
        If Me.InvokeRequired Then
            Dim d As New ShowMessageCallback(AddressOf ShowMessage)
            Return Me.Invoke(d, New Object() {msg, options, title, buttonNames})
        Else
            CustomMsgBox.PatchMsgBox(buttonNames)
            Return MsgBox(msg, options, title)
        End If
    End Function


    Private Delegate Sub updateStatusTextCallback(ByVal status As String, ByVal critical As Boolean)
    ''' <summary>
    ''' Sets the status strip text, in red when critical. Workers call it often, and each call waits
    ''' in Invoke for the UI thread, which answers only while it sits in one of the DoEvents wait
    ''' loops or is otherwise idle.
    ''' </summary>
    Private Sub updateStatusText(status As String, Optional critical As Boolean = False)

        ' InvokeRequired required compares the thread ID of the calling thread to
        ' the thread ID of the creating thread.
        ' If these threads are different, it returns true.
        If Me.InvokeRequired Then
            Dim d As New updateStatusTextCallback(AddressOf updateStatusText)
            Me.Invoke(d, New Object() {status, critical})
        Else
            ttStatusLabel.Text = status
            ttStatusLabel.ForeColor = If(critical, Color.Red, SystemColors.ControlText)
            ' Repaints the label now, because a caller on the UI thread may go straight into more
            ' blocking work.
            Application.DoEvents()
        End If
    End Sub

    Public Delegate Sub ResetUICallback()
    ''' <summary>
    ''' Restores the controls that the handlers disable before long work. It does nothing once the
    ''' form is no longer visible, which covers workers that end after the form closed.
    ''' </summary>
    Private Sub ResetUI()

        ' InvokeRequired required compares the thread ID of the calling thread to
        ' the thread ID of the creating thread.
        ' If these threads are different, it returns true.
        If Me.InvokeRequired Then
            Dim d As New ResetUICallback(AddressOf ResetUI)
            Me.Invoke(d, New Object() {})
        Else
            If Me.Visible Then
                ttProgressBar.Visible = False
                ' Scanning needs at least one adapter, so networkAdapterInfo must be assigned
                ' before the first call.
                btnScan.Enabled = networkAdapterInfo.Count > 0
                ' Enabled unconditionally here, then corrected just below by
                ' dgBoardList_SelectionChanged from the selected row's canUpdate and versionInfo.
                btnUpgrade.Enabled = True
                dgBoardList.Enabled = True
                btnVersions.Enabled = True

                dgBoardList_SelectionChanged(dgBoardList, EventArgs.Empty)

                Application.DoEvents()
            End If
        End If
    End Sub


    Private Delegate Sub updateBoardInfoCallback(ByVal newBuildInfo As Dictionary(Of String, String))
    ''' <summary>
    ''' Copies a refreshed board's values into the currently selected row, so the selection must
    ''' still be the board that was queried. Every key read here must exist in newBuildInfo, as it
    ''' does in any non-empty GetBuildInformation result; callers check Count &gt; 0 first.
    ''' </summary>
    Private Sub updateBoardInfo(newBuildInfo As Dictionary(Of String, String))

        ' InvokeRequired required compares the thread ID of the calling thread to
        ' the thread ID of the creating thread.
        ' If these threads are different, it returns true.
        If Me.InvokeRequired Then
            Dim d As New updateBoardInfoCallback(AddressOf updateBoardInfo)
            Me.Invoke(d, New Object() {newBuildInfo})
        Else

            dgBoardList.SelectedRows(0).Cells("build").Value = newBuildInfo("Build")
            dgBoardList.SelectedRows(0).Cells("canUpdate").Value = newBuildInfo("canUpdate")
            dgBoardList.SelectedRows(0).Cells("versionInfo").Value = newBuildInfo("VersionInfo")
            dgBoardList.SelectedRows(0).Cells("hwVersions").Value = newBuildInfo("hwVersions")
            dgBoardList.SelectedRows(0).Cells("fwVersions").Value = newBuildInfo("fwVersions")
            dgBoardList.SelectedRows(0).Cells("boardType").Value = newBuildInfo("boardType")

            ' An empty hostname leaves the earlier tooltip in place.
            If Not String.IsNullOrEmpty(newBuildInfo("hostname")) Then
                dgBoardList.SelectedRows(0).Cells("ipAddress").ToolTipText = newBuildInfo("hostname")
            End If

            ' Runs before the IP comparison, so the status line and buttons reflect the new
            ' canUpdate and versionInfo at once.
            dgBoardList_SelectionChanged(dgBoardList, EventArgs.Empty)

            If (newBuildInfo("ipAddress") <> dgBoardList.SelectedRows(0).Cells("ipAddress").Value) Then
                dgBoardList.SelectedRows(0).Cells("ipAddress").Value = newBuildInfo("ipAddress")
                ipUpdated = True
            Else
                ipUpdated = False
            End If

            Application.DoEvents()
        End If
    End Sub


    Private Delegate Sub addBoardToListCallback(ByVal buildInfo As Dictionary(Of String, String))
    ''' <summary>
    ''' Appends one row for a discovered board, shows the grid that btnScan_Click hid, and resizes
    ''' the window to fit the rows. buildInfo must hold every key read here, as any non-empty
    ''' GetBuildInformation result does.
    ''' </summary>
    Private Sub addBoardToList(buildInfo As Dictionary(Of String, String))

        ' InvokeRequired required compares the thread ID of the calling thread to
        ' the thread ID of the creating thread.
        ' If these threads are different, it returns true.
        If Me.InvokeRequired Then
            Dim d As New addBoardToListCallback(AddressOf addBoardToList)
            Me.Invoke(d, New Object() {buildInfo})
        Else

            ' Rows.Add() returns the new row's index, which is used to fetch the row object.
            Dim newRow As DataGridViewRow = dgBoardList.Rows(dgBoardList.Rows.Add())

            newRow.Cells("ipAddress").Value = buildInfo("ipAddress")

            If Not String.IsNullOrEmpty(buildInfo("hostname")) Then
                newRow.Cells("ipAddress").ToolTipText = buildInfo("hostname")
            End If

            newRow.Cells("macID").Value = buildInfo("macID")
            newRow.Cells("boardType").Value = buildInfo("boardType")
            newRow.Cells("build").Value = buildInfo("Build")
            newRow.Cells("canUpdate").Value = buildInfo("canUpdate")
            newRow.Cells("versionInfo").Value = buildInfo("VersionInfo")
            newRow.Cells("IPv6").Value = buildInfo("IPv6")
            newRow.Cells("hwVersions").Value = buildInfo("hwVersions")
            newRow.Cells("fwVersions").Value = buildInfo("fwVersions")

            dgBoardList.Visible = True
            ' Mono sizes the AllCells columns only while the grid is shown, so the first row, added
            ' while it was hidden, is measured again here.
            dgBoardList.AutoResizeColumns()
            ' Window size = borders and title bar (window size minus client size) + the grid's
            ' offset and size + status strip. Setting MaximumSize to the same value locks the window
            ' to exactly fit the grid, one step per added board. The grid's size is its visible
            ' columns, header and rows (it has no border, row headers or scroll bars): Mono's
            ' PreferredSize of a DataGridView is not that, and Mono has no client top on the screen
            ' without a window manager.
            MinimumSize = New Size(Width - ClientSize.Width + dgBoardList.Location.X + dgBoardList.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible).Sum(Function(c) c.Width),
                                   Height - ClientSize.Height + dgBoardList.Location.Y + dgBoardList.ColumnHeadersHeight + dgBoardList.Rows.GetRowsHeight(DataGridViewElementStates.Visible) + StatusStrip1.Size.Height)
            ' Worked example: a window 816 wide with a client area 800 wide gives 16 for the
            ' borders. A grid at x 12 whose visible columns sum to 700 then yields a width of 728.
            ' The height is built the same way from the title bar, the header, every visible row
            ' and the status strip, so each new row grows the window by one row height.
            MaximumSize = MinimumSize

            dgBoardList_SelectionChanged(dgBoardList, EventArgs.Empty)

            Application.DoEvents()
        End If
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = String.Format("{0} ({1} - {2:d})",
                                My.Application.Info.AssemblyName,
                                FileVersionInfo.GetVersionInfo(Application.ExecutablePath).FileVersion,
                                New DateTime(2000, 1, 1).AddDays(My.Application.Info.Version.Build))

        ' The designed size becomes the smallest allowed window; addBoardToList later replaces
        ' both limits.
        MinimumSize = Size
        MaximumSize = New Size(My.Computer.Screen.WorkingArea.Width, My.Computer.Screen.WorkingArea.Height)

    End Sub


    ''' <summary>
    ''' Startup order: probe the Subversion server, collect the adapters, then try each board listed
    ''' as HostName in QDServers.ini and stop at the first one that answers. A full scan starts only
    ''' if no board was found. If there are no adapters, the UI is reset instead.
    ''' </summary>
    Private Sub MainForm_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Try
            ' Ping throws when the host name cannot be resolved, so any failure counts as
            ' unavailable.
            svnServerAvailable = My.Computer.Network.Ping("svnserver.example")
        Catch ex As Exception
            svnServerAvailable = False
        End Try

        networkAdapterInfo = GetLocalGatewayAndAdapterNumbers()

        ' Try to load last used board
        ' Mono has no system directory (""), so a "System32" beside the exe stands for it there.
        Dim sysDirInfo As New DirectoryInfo(If(Environment.SystemDirectory <> "", Environment.SystemDirectory, Path.Combine(My.Application.Info.DirectoryPath, "System32")))
        ' Builds the path in the system directory's parent. For C:\Windows\System32 the name
        ' System32 is removed, leaving C:\Windows\, and the file name is appended. Under Mono, the
        ' System32 folder beside the executable plays that role.
        Dim qdServerFile As String = sysDirInfo.FullName.Replace(sysDirInfo.Name, "") & "\QDServers.ini"
        If (My.Computer.FileSystem.FileExists(qdServerFile)) Then
            Dim ip As String
            For Each line In File.ReadAllLines(qdServerFile)
                If (line.StartsWith("HostName=")) Then
                    ip = (line.Split("="))(1).Trim
                    ' Scan for current board
                    btnScan.Enabled = False
                    ttProgressBar.Visible = True
                    ' The second item is the display name. It is empty here, so the status line
                    ' shows only the address. With no third item, the board is added as a new row.
                    bgw_GetBoardInfo.RunWorkerAsync(New List(Of Object) From {ip, ""})
                    ' The UI thread waits here instead of returning, so the loop can stop at the
                    ' first board found. DoEvents keeps handling messages meanwhile, which the
                    ' worker needs: its updateStatusText and addBoardToList calls block in Invoke
                    ' until the UI thread processes them.
                    While (bgw_GetBoardInfo.IsBusy)
                        Thread.Sleep(100)
                        Application.DoEvents()
                    End While
                    ' DoEvents may have let the form close during the wait, so the controls are
                    ' touched only while the form is still shown.
                    If (Visible) Then
                        ttProgressBar.Visible = False
                        btnUpgrade.Visible = dgBoardList.Rows.Count > 0
                        btnVersions.Visible = dgBoardList.Rows.Count > 0
                        dgBoardList_SelectionChanged(dgBoardList, EventArgs.Empty)
                        btnScan.Enabled = True
                    End If

                    ' Stop here once the board was found
                    If dgBoardList.Rows.Count > 0 Then
                        Exit Sub
                    End If
                End If
            Next
        End If

        ' Reached when there was no file, no HostName line or no answering board.
        If (networkAdapterInfo.Count > 0) Then
            ' Initiate first scan if at least one local subnet exists, otherwise scanning will fail
            btnScan.PerformClick()
        Else
            ResetUI()
        End If
    End Sub


    ''' <summary>
    ''' Closing waits until a running scan has seen its cancel request and a running image upgrade
    ''' has ended. DoEvents keeps the workers' Invoke calls flowing meanwhile, since they run on
    ''' this thread. The image upgrade checks for no cancel request, so closing waits for it to
    ''' finish.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If (bgw_ScanForBoards.IsBusy) Then
            bgw_ScanForBoards.CancelAsync()
        End If
        While (bgw_ScanForBoards.IsBusy)
            Thread.Sleep(100)
            Application.DoEvents()
        End While

        While (bgw_Update.IsBusy)
            Thread.Sleep(100)
            Application.DoEvents()
        End While


    End Sub


    ''' <summary>
    ''' Clears the grid, hides it until the first board arrives, refreshes the adapter list and runs
    ''' bgw_ScanForBoards while pumping messages. The plural "s" is chosen from the adapter count
    ''' known before that refresh.
    ''' </summary>
    Private Sub btnScan_Click(sender As Object, e As EventArgs) Handles btnScan.Click

        btnScan.Enabled = False
        btnUpgrade.Visible = False
        btnVersions.Visible = False

        dgBoardList.Rows.Clear()
        dgBoardList.Visible = False
        ttStatusLabel.Text = "Scanning local network" & If(networkAdapterInfo.Count > 1, "s", "") & "…"
        ttProgressBar.Visible = True

        ' Re-read so that adapters that came up since startup are scanned.
        ' GetLocalGatewayAndAdapterNumbers shows a warning box when it finds none.
        networkAdapterInfo = GetLocalGatewayAndAdapterNumbers()
        bgw_ScanForBoards.RunWorkerAsync()

        While (bgw_ScanForBoards.IsBusy)
            Thread.Sleep(100)
            Application.DoEvents()
        End While
        If (Visible) Then
            ttProgressBar.Visible = False
            btnUpgrade.Visible = dgBoardList.Rows.Count > 0
            btnVersions.Visible = dgBoardList.Rows.Count > 0
            btnScan.Enabled = True
        End If

    End Sub


    ''' <summary>
    ''' Refuses to start while another listed application holds its named mutex. It then asks for an
    ''' image or binaries upgrade when the board allows both, picks the address used to reach the
    ''' board, runs the matching worker and waits with DoEvents until it ends.
    ''' </summary>
    Private Sub btnUpgrade_Click(sender As Object, e As EventArgs) Handles btnUpgrade.Click

        Dim runningApplications As String = ""
        Dim runningMutex As New List(Of Mutex)

        Dim applications As New Dictionary(Of String, String)
        applications.Add("AFSEM_Desktop", "FusionScope Software")
        applications.Add("AFSEM_TestSuite", "FusionScope - Test Suite")
        applications.Add("AFSEM_Test_NoiseDiagnostic", "FusionScope - Noise Diagnostic")
        applications.Add("AFSEM_ParameterTool", "Parameter Tool")

        ' Check whether any of these applications is running…
        For Each app In applications
            Try
                ' If OpenExisting does not throw an exception, the mutex is
                ' known to the OS, and thus the application is already running.
                Dim appMutex As Mutex = Mutex.OpenExisting(app.Key)
                ' The handle is kept only so it can be released below; opening an existing mutex
                ' does not take ownership of it.
                runningMutex.Add(appMutex)
                runningApplications &= vbCrLf & app.Value
            Catch ex As WaitHandleCannotBeOpenedException
                ' Mutex does not exist, application is not running
            End Try
        Next

        If runningApplications <> "" Then
            For Each runningAppMutex In runningMutex
                runningAppMutex.Dispose()
            Next
            ' Substring(2) drops the first separator, so any further vbCrLf means at least two
            ' names and selects the plural. An information box has only OK, so this check returns
            ' from the method whenever an application was found.
            If (MsgBox("Please close the following application" & If(runningApplications.Substring(2).Contains(vbCrLf), "s", "") & " before upgrading the system:" & vbCrLf & runningApplications, vbInformation, "FusionScope Software is Running") = vbOK) Then
                Exit Sub
            End If
        End If

        btnUpgrade.Enabled = False
        btnScan.Enabled = False
        btnVersions.Enabled = False
        dgBoardList.Enabled = False

        Dim updateType As MsgBoxResult

        ' The binaries choice needs a reachable Subversion server, a board not on a 169.254
        ' zeroconf address, and canUpdate "1", which GetBuildInformation sets only when
        ' /root/update_qd_binaries exists. Boards with "2" go straight to the image path.
        If svnServerAvailable AndAlso
           Not (dgBoardList.SelectedRows(0).Cells("ipAddress").Value.ToString.StartsWith("169.254.")) AndAlso
           dgBoardList.SelectedRows(0).Cells("canUpdate").Value = "1" Then
            ' Yes is labelled Image and No is labelled Binaries, so later tests treat Yes as a
            ' full image update and No as binaries only.
            updateType = ShowMessage("Do you want to perform a full system image update or update the microscope binaries from Subversion only?",
                                     vbQuestion Or vbYesNoCancel,
                                     "Select Upgrade Type",
                                     {"Image", "Binaries", "Cancel"})
        Else
            updateType = MsgBoxResult.Yes
        End If

        If updateType <> MsgBoxResult.Cancel Then

            If updateType = MsgBoxResult.Yes Then
                ' The file dialog opens in a Controller Image folder beside the executable if one
                ' exists, otherwise in that folder under Program Files.
                Dim startDir As String = My.Application.Info.DirectoryPath
                If My.Computer.FileSystem.DirectoryExists(startDir & "\Controller Image") Then
                    startDir = startDir & "\Controller Image"
                Else
                    startDir = FileIO.SpecialDirectories.ProgramFiles & "\FusionScope Software\Controller Image"
                End If
                OpenFileDialog1.InitialDirectory = startDir
                If (OpenFileDialog1.ShowDialog() <> DialogResult.OK) Then
                    ' user canceled at file open dialog
                    ResetUI()
                    Exit Sub
                End If
            End If

            ttProgressBar.Visible = True
            ' Address precedence: a 169.254 zeroconf IPv4 address comes first, because it needs no
            ' scope. Next is the IPv6 link-local address, which needs the scope id of the adapter
            ' on the board's IPv4 subnet. Otherwise the IPv4 address is used. Example: fe80::1
            ' with adapter scope 3 becomes fe80::1%3.
            If dgBoardList.SelectedRows(0).Cells("ipAddress").Value.ToString.StartsWith("169.254.") Then
                ' Board is currently unconfigured. Use link-local (network agnostic) zeroconf address
                currentIP = CStr(dgBoardList.SelectedRows(0).Cells("ipAddress").Value)
            ElseIf dgBoardList.SelectedRows(0).Cells("IPv6").Value <> "" Then
                ' Board can be accessed via IPv6 network adapter. Use network agnostic link-local IPv6 address
                currentIP = CStr(dgBoardList.SelectedRows(0).Cells("IPv6").Value)
                ' A '%' means the address already carries its scope. Without one, the scope comes
                ' from the board's IPv4 subnet, and if no adapter matches, the address stays
                ' unscoped.
                If Not currentIP.Contains("%") Then
                    'Not Windows - need to make sure to specify the correct network interface
                    Dim adapterNumber As String = GetAdapterNumberForAddress(CStr(dgBoardList.SelectedRows(0).Cells("ipAddress").Value))
                    If (adapterNumber = "") Then
                        ' Problem, will probably fail…
                    Else
                        currentIP &= "%" & adapterNumber
                    End If
                End If
            Else
                ' Board probably from before IPv6 support; use IPv4 address
                currentIP = CStr(dgBoardList.SelectedRows(0).Cells("ipAddress").Value)
            End If

            Dim work As BackgroundWorker
            If updateType = MsgBoxResult.Yes Then
                work = bgw_Update
            Else
                work = bgw_UpdateBinaries
            End If

            ' The image worker takes its file from OpenFileDialog1 and its address from currentIP,
            ' so it needs no argument. The binaries worker gets a two-item list of software and
            ' firmware revisions.
            If updateType = MsgBoxResult.Yes Then
                work.RunWorkerAsync()
            Else
                Dim versionSelection As New BinariesUpdateVersionSelection
                If versionSelection.ShowDialog() = DialogResult.Cancel Then
                    ' user canceled at version selection
                    ResetUI()
                    Exit Sub
                Else
                    ' An unchecked box sends an empty string for that revision.
                    work.RunWorkerAsync(New List(Of String) From {If(versionSelection.cb_SoftwareRev.Checked, versionSelection.txt_SoftwareRev.Text, ""), If(versionSelection.cb_FirmwareRev.Checked, versionSelection.txt_FirmwareRev.Text, "")})
                End If
            End If

            ' Same wait pattern as in MainForm_Shown: the worker's dialogs and status updates run
            ' through Invoke, which DoEvents lets the UI thread serve.
            While (work.IsBusy)
                Thread.Sleep(100)
                Application.DoEvents()
            End While
        End If

        If Visible Then
            ResetUI()
        End If
    End Sub

    Private Sub btnVersions_Click(sender As Object, e As EventArgs) Handles btnVersions.Click
        ' Turns each version block into one line. Example: "--- ./SEM/ctrl --- … Version: 1.2 …
        ' Revision: 345" becomes "SEM/ctrl: Version 1.2 (SVN r345)". Singleline lets .*? span the
        ' line breaks inside a block.
        Dim softwareVersions As String = Regex.Replace(dgBoardList.SelectedRows(0).Cells("versionInfo").Value, "---.*?\./([^/ ]*/[^/ ]*) ---.*?Version: ([0-9.]*).*?Revision: ([0-9]*)", "$1: Version $2 (SVN r$3)", RegexOptions.Singleline)
        Dim formattedSoftwareVersions As String = ""

        Dim modules As String() = {"Chamber", "SEM", "AFM", "EDX", "Logger", "FPGA"}
        For Each module_name In modules
            ' Groups the lines by module in this fixed order, and a module with no lines gets no
            ' heading. Each match runs from the module prefix up to the first ')', which is one
            ' reformatted line.
            Dim moduleMatch = (New Regex(module_name & "/.*?\)", RegexOptions.Multiline)).Match(softwareVersions)
            If moduleMatch.Success Then
                formattedSoftwareVersions &= vbCrLf & "* " & module_name & vbCrLf
            End If
            While moduleMatch.Success
                ' Drops the "Module/" prefix, so "SEM/ctrl: Version 1.2 (SVN r345)" is listed as
                ' "ctrl: Version 1.2 (SVN r345)" under "* SEM".
                formattedSoftwareVersions &= moduleMatch.Groups(0).ToString.Substring(module_name.Length + 1) & vbCrLf

                ' Next match
                moduleMatch = moduleMatch.NextMatch
            End While
        Next
        ' The kernel build and the software section always come first; board lines or the failure
        ' note are appended after them.
        formattedSoftwareVersions = "** Kernel Image r" + dgBoardList.SelectedRows(0).Cells("build").Value + vbCrLf + vbCrLf + "** SOFTWARE" + vbCrLf + vbCrLf + formattedSoftwareVersions.Trim

        If (dgBoardList.SelectedRows(0).Cells("hwVersions").Value <> "") AndAlso (dgBoardList.SelectedRows(0).Cells("fwVersions").Value <> "") Then

            Dim headerShown As Boolean = False
            ' Both scripts' outputs are split into lines and paired by index, so line i of the
            ' hardware list must describe the same board as line i of the firmware list.
            Dim hwVersions As String() = dgBoardList.SelectedRows(0).Cells("hwVersions").Value.ToString.Split(vbLf)
            Dim fwVersions As String() = dgBoardList.SelectedRows(0).Cells("fwVersions").Value.ToString.Split(vbLf)

            For i = 0 To hwVersions.Length - 1
                ' The heading appears once, before the first present board. If every board is "not
                ' present", neither the heading nor any line is added.
                If Not (headerShown) AndAlso Not (hwVersions(i).Contains("not present")) Then
                    headerShown = True
                    formattedSoftwareVersions &= vbCrLf & vbCrLf & "** BOARDS (HW/FW)" & vbCrLf & vbCrLf
                End If
                If Not (hwVersions(i).Contains("not present")) Then
                    ' Keeps the first word, plus the text after the last colon without leading
                    ' zeros: "SEM board: 0003" becomes "SEM: Rev 3/", and the firmware part
                    ' follows on the same line.
                    formattedSoftwareVersions &= Regex.Replace(hwVersions(i), "^(.+?) .*:0*(.*)", "$1: Rev $2/")
                    If (fwVersions(i).Contains("not present")) Then
                        formattedSoftwareVersions &= "unprogrammed" & vbCrLf
                    Else
                        ' Keeps what follows the last '=' and its spaces, so "SEM fw = 1234" adds
                        ' "SVN r1234".
                        formattedSoftwareVersions &= "SVN r" & Regex.Replace(fwVersions(i), ".*= *(.*)", "$1") & vbCrLf
                    End If
                End If
            Next
        Else
            ' An empty hwVersions or fwVersions means the detection scripts were missing or timed
            ' out on the board.
            formattedSoftwareVersions &= vbCrLf & vbCrLf & "** BOARDS (HW/FW)" & vbCrLf & vbCrLf & "FAILED TO READ BOARD INFO"
        End If

        ' display software info
        If ShowMessage(formattedSoftwareVersions, vbInformation Or vbYesNo, "Version Information", {"Close", "Copy"}) = MsgBoxResult.No Then
            ' The second button, labelled Copy, returns No. This handler runs on the UI thread, so
            ' the clipboard is set directly.
            Clipboard.SetText(formattedSoftwareVersions)
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the status text and button states from the selected row. Other methods call it
    ''' directly after they change row values, because editing values does not change the selection.
    ''' </summary>
    Private Sub dgBoardList_SelectionChanged(sender As Object, e As EventArgs) Handles dgBoardList.SelectionChanged
        If dgBoardList.SelectedRows.Count > 0 AndAlso dgBoardList.SelectedRows(0).Cells("ipAddress").ToolTipText <> "" Then
            updateStatusText("Selected board: " & dgBoardList.SelectedRows(0).Cells("ipAddress").ToolTipText, False)
        Else
            updateStatusText("", False)
        End If

        ' canUpdate "1" (binaries script present) and "2" (image only) allow upgrading. Any other
        ' value is a reason text set by GetBuildInformation, such as "Flash not initialized".
        btnUpgrade.Enabled = dgBoardList.SelectedRows.Count > 0 AndAlso (dgBoardList.SelectedRows(0).Cells("canUpdate").Value = "1" Or dgBoardList.SelectedRows(0).Cells("canUpdate").Value = "2")
        ' The reason goes into Tag and into the tooltip. MainForm_MouseMove shows it, because a
        ' disabled button shows no tooltip of its own.
        btnUpgrade.Tag = If(btnUpgrade.Enabled OrElse dgBoardList.SelectedRows.Count = 0, "", "Cannot upgrade System" + vbCrLf + dgBoardList.SelectedRows(0).Cells("canUpdate").Value)
        ToolTip1.SetToolTip(btnUpgrade, btnUpgrade.Tag)

        ' Versions need the versionInfo text. A board without the version tool returns an empty
        ' string, which keeps the button disabled.
        btnVersions.Enabled = dgBoardList.SelectedRows.Count > 0 AndAlso Not (String.IsNullOrEmpty(dgBoardList.SelectedRows(0).Cells("versionInfo").Value))
    End Sub

    ''' <summary>
    ''' Menu actions on the selected board: copy the clicked cell, open an SSH console, refresh the
    ''' row, or reboot after confirmation. Refresh and reboot run on workers while the UI thread
    ''' pumps messages; ResetUI then re-enables the controls.
    ''' </summary>
    Private Sub contextMenu_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles ctxtMenu.ItemClicked
        If e.ClickedItem.Name = "ctxtMenu_Copy" Then
            ' CurrentCell is the right-clicked cell, set in dgBoardList_CellMouseDown.
            If Not (IsNothing(dgBoardList.CurrentCell.Value)) Then
                Clipboard.SetText(Me.dgBoardList.CurrentCell.Value)
            End If
        ElseIf e.ClickedItem.Name = "ctxtMenu_SSH" Then
            ' Uses the board's IPv6 link-local address, if it has one, when an adapter shares the
            ' board's IPv4 subnet, otherwise the IPv4 address.
            Dim workingAdapter As String = GetAdapterNumberForAddress(dgBoardList.SelectedRows(0).Cells("ipAddress").Value)
            Dim sshTarget As String
            If (workingAdapter <> "") AndAlso (CStr(dgBoardList.SelectedRows(0).Cells("IPv6").Value) <> "") Then
                If (CStr(dgBoardList.SelectedRows(0).Cells("IPv6").Value).Contains("%")) Then
                    sshTarget = CStr(dgBoardList.SelectedRows(0).Cells("IPv6").Value)
                Else
                    'Not Windows - need to make sure to specify the correct network interface
                    sshTarget = CStr(dgBoardList.SelectedRows(0).Cells("IPv6").Value) & "%" & workingAdapter
                End If
            Else
                sshTarget = CStr(dgBoardList.SelectedRows(0).Cells("ipAddress").Value)
            End If
            ' Only a parsed IP literal made of digits, letters, ':', '.' and '%' is put into the
            ' ssh.exe command line. Anything else, such as the "N/A" stored when no IPv4 address
            ' was found, gets an error box.
            If IsAddressLiteral(sshTarget) Then
                Shell("ssh.exe " & USERNAME & "@" & sshTarget, AppWinStyle.NormalFocus)
            Else
                ShowMessage("The device address is not a valid IP address:" & vbCrLf & vbCrLf & sshTarget, vbCritical, "Unable to Open SSH Shell")
            End If
        ElseIf e.ClickedItem.Name = "ctxtMenu_Update" Then
            ctxtMenu.Close()
            ttProgressBar.Visible = True

            btnUpgrade.Enabled = False
            btnScan.Enabled = False
            btnVersions.Enabled = False
            dgBoardList.Enabled = False

            ' A link-local IPv6 address needs the scope of the adapter on the board's IPv4 subnet,
            ' as in the Reboot branch below. A board without one is reached through its IPv4 address.
            Dim updateAddress As String = CStr(dgBoardList.SelectedRows(0).Cells("IPv6").Value)
            ' Empty when no adapter shares the board's IPv4 subnet; the IPv6 address is then used
            ' without a scope.
            Dim updateAdapter As String = GetAdapterNumberForAddress(dgBoardList.SelectedRows(0).Cells("ipAddress").Value)
            If (updateAddress = "") Then
                updateAddress = CStr(dgBoardList.SelectedRows(0).Cells("ipAddress").Value)
            ElseIf Not (updateAddress.Contains("%")) AndAlso (updateAdapter <> "") Then
                updateAddress &= "%" & updateAdapter
            End If
            ' TriState.True as the third item makes bgw_GetBoardInfo_DoWork update the selected
            ' row instead of adding one. The hostname tooltip is passed as the display name.
            bgw_GetBoardInfo.RunWorkerAsync(New List(Of Object) From {updateAddress, dgBoardList.SelectedRows(0).Cells("ipAddress").ToolTipText, TriState.True})

            While (bgw_GetBoardInfo.IsBusy)
                Thread.Sleep(100)
                Application.DoEvents()
            End While

            ResetUI()
        ElseIf e.ClickedItem.Name = "ctxtMenu_Reboot" Then
            ctxtMenu.Close()
            ' The buttons are Cancel and Reboot, so choosing Reboot returns MsgBoxResult.No.
            If ShowMessage("Please make sure that the FusionScope is in a safe state and that nobody is currently using it before rebooting.", vbExclamation Or vbYesNo, "System Reboot", {"Cancel", "Reboot"}) = MsgBoxResult.No Then
                ctxtMenu.Close()
                ttProgressBar.Visible = True

                btnUpgrade.Enabled = False
                btnScan.Enabled = False
                btnVersions.Enabled = False
                dgBoardList.Enabled = False

                ' Need to find out whether we can access the board via a link-local IPv6 address and if so, which network interface we require.
                ' Use a link-local v4 zeroconf address if available no matter what; zeroconf has precedence and doesn’t require a scope
                Dim deviceAddress As String = CStr(dgBoardList.SelectedRows(0).Cells("ipAddress").Value)
                ' A zeroconf IPv4 address wins over IPv6 because it needs no scope. Otherwise the
                ' IPv6 address gets the scope of the adapter on the board's IPv4 subnet, if one
                ' matches. A board without an IPv6 address keeps its IPv4 address.
                If Not (deviceAddress.StartsWith("169.254.")) AndAlso (CStr(dgBoardList.SelectedRows(0).Cells("IPv6").Value) <> "") Then
                    ' Board is not using link-local v4 zeroconf address.
                    deviceAddress = CStr(dgBoardList.SelectedRows(0).Cells("IPv6").Value)
                    If Not (deviceAddress.Contains("%")) Then
                        'Not Windows - find out which network interface we probably need
                        Dim workingAdapter As String = GetAdapterNumberForAddress(dgBoardList.SelectedRows(0).Cells("ipAddress").Value)
                        If (workingAdapter <> "") Then
                            deviceAddress &= "%" & workingAdapter
                        End If
                    End If
                End If
                ' The reboot and the later reconnect both use deviceAddress; the tooltip serves
                ' only as the display name.
                bgw_Reboot.RunWorkerAsync(New List(Of Object) From {deviceAddress, dgBoardList.SelectedRows(0).Cells("ipAddress").ToolTipText})

                While (bgw_Reboot.IsBusy)
                    Thread.Sleep(100)
                    Application.DoEvents()
                End While

                ResetUI()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Right-clicking a data cell makes it current, labels the Copy item with its value, attaches
    ''' the menu and opens it at the cursor. Header cells have index -1 and are ignored.
    ''' </summary>
    Private Sub dgBoardList_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgBoardList.CellMouseDown
        If e.Button = System.Windows.Forms.MouseButtons.Right AndAlso (e.ColumnIndex <> -1) AndAlso (e.RowIndex <> -1) Then
            ctxtMenu_Copy.Text = "Copy '" + dgBoardList.Rows(e.RowIndex).Cells(e.ColumnIndex).Value + "' to Clipboard"
            dgBoardList.Rows(e.RowIndex).Cells(e.ColumnIndex).ContextMenuStrip = Me.ctxtMenu
            dgBoardList.CurrentCell = dgBoardList.Rows(e.RowIndex).Cells(e.ColumnIndex)
            ' Mono never shows a cell's own ContextMenuStrip, so the menu is shown here too.
            ctxtMenu.Show(Cursor.Position)
        End If
    End Sub


    ''' <summary>
    ''' Collects the values for one grid row over SSH. Returns an empty dictionary when the
    ''' connection fails. Any exception after connecting ends collection silently and empties the
    ''' result too, so it never lacks a key that the grid reads.
    ''' </summary>
    Private Function GetBuildInformation(ipAddress As String) As Dictionary(Of String, String)
        Dim buildInfo As New Dictionary(Of String, String)

        ' Logs in with the password as USERNAME for this query; later root work goes through su in
        ' a ShellStream.
        Dim authMethod As New Renci.SshNet.PasswordAuthenticationMethod(USERNAME, PASSWORD)
        Dim sshConnection As New Renci.SshNet.ConnectionInfo(ipAddress, USERNAME, authMethod)

        Using sshClient As New Renci.SshNet.SshClient(sshConnection)
            Try

                sshClient.Connect()
                If (sshClient.IsConnected) Then

                    ' Any address containing '::', such as fe80::1%3, takes this branch.
                    If (ipAddress.Contains("::")) Then
                        ' Passed address was an IPv6 address; we need to find the associated IPv4 address,
                        ' because all our utilities only support IPv4 addresses
                        Dim ipv4 As String = ""
                        Dim loopCount As Integer = 0
                        ' Makes up to 50 tries, 500 ms apart, to read the board's IPv4 address.
                        ' Empty output still splits into one empty entry, which leaves ipv4 empty
                        ' and forces another try. After the last try, "N/A" is stored.
                        While (ipv4 = "" AndAlso loopCount < 50)
                            Using sshCmd As Renci.SshNet.SshCommand = sshClient.RunCommand("ifconfig | grep inet | grep Bcast | awk '{print $2}' | awk -F ':' '{print $2}'")
                                ' Some SOM devices expose two IPv4 addresses if configured with DHCP, but the CM returns all IPv4 addresses to Renci
                                ' Also sometimes:
                                ' Renci.SshNet.Common.SshOperationTimeoutException: "$ ifconfig | grep inet | grep Bcast | awk '{print $2}' | awk -F ':' '{print $2}';" (BusyWithAnotherCommand)
                                Dim possibleIPv4Addresses As String() = sshCmd.Result.Trim.Split(vbLf)
                                ' A single line is taken as it is, without a ping. With several
                                ' lines, each is pinged for 500 ms and the last one that answers
                                ' wins.
                                If (possibleIPv4Addresses.Count = 1) Then
                                    ipv4 = possibleIPv4Addresses.First.Trim
                                Else
                                    ' We have more than one IPv4 address; need to check them all to find the working one
                                    For Each possibleAddress In possibleIPv4Addresses
                                        Try
                                            If My.Computer.Network.Ping(possibleAddress.Trim, 500) Then
                                                ipv4 = possibleAddress.Trim
                                            End If
                                        Catch ex As Exception
                                            ' Do nothing, we're looking for the right address
                                        End Try
                                    Next
                                End If
                            End Using
                            If (ipv4 = "") Then
                                ' Required info not yet obtained. Try again.
                                Thread.Sleep(500)
                                loopCount += 1
                            End If
                        End While
                        If (ipv4 = "") Then
                            ipv4 = "N/A"
                        End If
                        buildInfo("ipAddress") = ipv4
                        buildInfo("IPv6") = ipAddress

                    Else
                        ' Passed address was an IPv4 address, we need to fetch the IPv6 linklocal address
                        Using sshCmd As Renci.SshNet.SshCommand = sshClient.RunCommand("ifconfig | grep inet6 | grep fe80:: | awk '{print $3}' | awk -F '/' '{print $1}'")
                            ' Everything the fe80:: filter prints, trimmed as a whole, becomes the
                            ' IPv6 value.
                            buildInfo("IPv6") = sshCmd.Result.Trim
                        End Using
                        buildInfo("ipAddress") = ipAddress
                    End If

                    Using sshCmd As Renci.SshNet.SshCommand = sshClient.RunCommand("hostname")
                        Dim hostname As String = sshCmd.Result.Trim
                        ' A board with no configured hostname prints "(none)", which is stored as
                        ' empty so no tooltip is set.
                        buildInfo("hostname") = If(hostname = "(none)", "", hostname)
                    End Using

                    Using sshCmd As Renci.SshNet.SshCommand = sshClient.RunCommand("ifconfig | grep HWaddr | awk '{print $5}'")
                        ' Only the first interface's MAC is kept.
                        buildInfo("macID") = (sshCmd.Result.Split(vbLf)).First.Trim
                    End Using

                    Using sshCmd As Renci.SshNet.SshCommand = sshClient.RunCommand("cat /etc/os-release | grep svn | sed -e 's/.*svn//'")
                        ' Keeps the text after "svn" in the os-release line, which
                        ' btnVersions_Click shows as the kernel image revision.
                        buildInfo("Build") = sshCmd.Result.Trim
                    End Using

                    ' canUpd starts at "1", and each check below runs only while it is still "1".
                    ' The first check that fails leaves its reason text, which becomes the
                    ' disabled button's tooltip.
                    Dim canUpd As String = "1"
                    ' Prints 1 if fw_setenv exists in /usr/sbin or /usr/bin, otherwise 0.
                    Using sshCmd As Renci.SshNet.SshCommand = sshClient.RunCommand("[ -e /usr/sbin/fw_setenv ] && echo 1 || { [ -e /usr/bin/fw_setenv ] && echo 1; } || echo 0")
                        If (sshCmd.Result.Trim <> "1") Then
                            canUpd = "'fw_setenv' missing"
                        End If
                    End Using

                    buildInfo("boardType") = "unknown"

                    If (canUpd = "1") Then
                        Using sshCmd As Renci.SshNet.SshCommand = sshClient.RunCommand("[ -e /mnt/calibrations ] && echo 1 || echo 0")
                            If (sshCmd.Result.Trim <> "1") Then
                                canUpd = "Flash not initialized"
                            End If
                        End Using

                        ' Uses an interactive shell because su reads the password from a terminal.
                        ' Any exception in this block, including date output that is not a number,
                        ' becomes "Could not log in as root".
                        Using sshShell As Renci.SshNet.ShellStream = sshClient.CreateShellStream(My.Application.Info.AssemblyName, 120, 40, 800, 600, 1024)
                            Try
                                ' Logging in happens only when su answers with "Password:". Any
                                ' other reply skips the board type and clock sync and leaves
                                ' canUpd unchanged.
                                If GetOutputFromShellCommand(sshShell, "su").Contains("Password:") Then
                                    GetOutputFromShellCommand(sshShell, ROOT_PWD)
                                    ' The first non-empty output line is the board value (the
                                    ' board's terminal ends lines with CR LF on any PC). A "Bad
                                    ' CRC" result means the environment couldn't be read.
                                    buildInfo("boardType") = GetOutputFromShellCommand(sshShell, "fw_printenv board | sed -e 's/board=//'").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)(0)
                                    ' fw_printenv reports a bad CRC when the environment cannot be
                                    ' read; the board type and the reason are then replaced.
                                    If (buildInfo("boardType").Contains("Bad CRC")) Then
                                        buildInfo("boardType") = "U-Boot uninitialized"
                                        canUpd = "Bootlader environment corrupt"
                                    End If

                                    ' Sync system clock with utility's
                                    ' get current board time
                                    Dim curBoardTime As Long = Convert.ToInt64(GetOutputFromShellCommand(sshShell, "date +'%s'").Trim.Split(vbCr).First)
                                    ' get current time
                                    Dim currentTime As Double = (Date.UtcNow - New Date(1970, 1, 1, 0, 0, 0, 0)).TotalSeconds()
                                    ' Compares the board's seconds since the Unix epoch with the
                                    ' PC's UTC seconds. A board at 1000 while the PC is at 5000
                                    ' differs by 4000, which is more than 3600, so the board date
                                    ' is set to the PC value. A smaller drift is left alone.
                                    If Math.Abs(curBoardTime - currentTime) > 3600 Then
                                        ' Drift greater than 1 hour detected, fix it!
                                        GetOutputFromShellCommand(sshShell, "date @" & Convert.ToInt64(currentTime))
                                    End If
                                End If
                            Catch
                                ' A timeout or parse error inside the shell lands here too, not
                                ' only a failed su.
                                canUpd = "Could not log in as root"
                            End Try
                        End Using
                    End If

                    If canUpd = "1" Then
                        Using sshCmd As Renci.SshNet.SshCommand = sshClient.RunCommand("mountpoint -n /")
                            ' The root filesystem must be the first partition of mmcblk0; anything
                            ' else is treated as the recovery partition.
                            If Not (sshCmd.Result.Contains("/dev/mmcblk0p1")) Then
                                canUpd = "Board is booted into recovery partition"
                            End If
                        End Using
                    End If

                    If canUpd = "1" Then
                        Using sshShell As Renci.SshNet.ShellStream = sshClient.CreateShellStream(My.Application.Info.AssemblyName, 120, 40, 800, 600, 1024)
                            Try
                                If GetOutputFromShellCommand(sshShell, "su").Contains("Password:") Then
                                    GetOutputFromShellCommand(sshShell, ROOT_PWD)
                                    ' Yields "1" when the binaries update script exists and "2"
                                    ' otherwise. Only the first line of the output, before the CR,
                                    ' is taken.
                                    canUpd = GetOutputFromShellCommand(sshShell, "[ -e /root/update_qd_binaries ] && echo '1' || echo '2'").Split(vbCr).First.Trim
                                End If
                            Catch
                                canUpd = "Could not log in as root"
                            End Try
                        End Using
                    End If
                    ' Stored as "1", "2" or a reason text; see dgBoardList_SelectionChanged.
                    buildInfo("canUpdate") = canUpd

                    ' Empty when the version tool is absent, which keeps btnVersions disabled.
                    Using sshCmd As Renci.SshNet.SshCommand = sshClient.RunCommand("[ -e /usr/bin/get_qdafsem_versions ] && get_qdafsem_versions || echo ''")
                        buildInfo("VersionInfo") = sshCmd.Result.Trim
                    End Using

                    ' Fetch firmare and hardware versions from 'canGate'
                    ' Distinguish between boards which don’t have the hard/firmware detection program yet: Save harwareVersion = "", firmwareVersion = "" in them
                    Using sshCmd As Renci.SshNet.SshCommand = sshClient.CreateCommand("[ -e /home/uscope/utils/get_fw_versions.sh ] && /home/uscope/utils/get_fw_versions.sh || echo ''")
                        ' The 10 s limit stops a hanging script from holding up the scan. A
                        ' timeout or other failure stores an empty string, which btnVersions_Click
                        ' reports as a failed read.
                        sshCmd.CommandTimeout = TimeSpan.FromSeconds(10)
                        Try
                            sshCmd.Execute()
                            buildInfo("fwVersions") = sshCmd.Result.Trim
                        Catch
                            buildInfo("fwVersions") = ""
                        End Try
                    End Using
                    Using sshCmd As Renci.SshNet.SshCommand = sshClient.CreateCommand("[ -e /home/uscope/utils/get_hw_versions.sh ] && /home/uscope/utils/get_hw_versions.sh || echo ''")
                        sshCmd.CommandTimeout = TimeSpan.FromSeconds(10)
                        Try
                            sshCmd.Execute()
                            buildInfo("hwVersions") = sshCmd.Result.Trim
                        Catch
                            buildInfo("hwVersions") = ""
                        End Try
                    End Using

                    ' Every key the grid reads has been set by this point.
                    sshClient.Disconnect()
                End If
            Catch
                ' we cannot do more here
                buildInfo.Clear()
            End Try
        End Using
        Return buildInfo
    End Function


    ''' <summary>
    ''' Sends one line to the shell and returns what arrives up to the next prompt (resultRx) within
    ''' timeOut ms, or Nothing if no prompt arrives. The echoed command and everything before it are
    ''' cut off, so after "su" the result starts with "Password:". The raw output is also written to
    ''' the console.
    ''' </summary>
    Private Function GetOutputFromShellCommand(ByRef sshShell As Renci.SshNet.ShellStream, ByVal cmd As String, Optional ByVal timeOut As Integer = 200) As String
        sshShell.WriteLine(cmd)
        Dim output As String = sshShell.Expect(resultRx, TimeSpan.FromMilliseconds(timeOut))
        Console.WriteLine(output)

        ' Remove interactive prompt part before command
        If Not (IsNothing(output)) AndAlso output.IndexOf(cmd) >= 0 Then
            ' Example: "~ $ su\r\nPassword: " becomes "Password: ". The pidof loops rely on this
            ' too: when no process exists, the remaining text starts with the "~" of the prompt.
            output = output.Substring(output.IndexOf(cmd) + cmd.Length).TrimStart()
        End If

        Return output
    End Function

    Private Function IsAddressLiteral(ByVal value As String) As Boolean
        Dim parsed As Net.IPAddress = Nothing
        Return Not String.IsNullOrEmpty(value) AndAlso
               Regex.IsMatch(value, "^[0-9A-Za-z:.%]+\z") AndAlso
               Net.IPAddress.TryParse(value, parsed)
    End Function

    Private Function QuoteShellArgument(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return ""
        End If
        ' Wraps the value in single quotes and turns each embedded quote into '\'' so the script
        ' receives it as one argument. For example, a'b becomes 'a'\''b'. An empty value adds no
        ' argument at all.
        Return "'" & value.Replace("'", "'\''") & "'"
    End Function

    Private Function GetAdapterNumberForAddress(ByVal sAddress As String) As String
        Dim subnetPrefix As String = ""
        For Each adapterSubnetInfo In networkAdapterInfo
            subnetPrefix = Regex.Matches(adapterSubnetInfo(0), "[0-9][0-9]*\.[0-9][0-9]*\.[0-9][0-9]*\.")(0).Value
            If sAddress.StartsWith(subnetPrefix) Then
                Return adapterSubnetInfo(1)
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' For each adapter that is up, looks for an IPv4 address and the scope id of an IPv6
    ''' link-local address, and keeps the pair only when both exist. A warning box appears when no
    ''' adapter qualifies, and the caller then gets an empty list.
    ''' </summary>
    Private Function GetLocalGatewayAndAdapterNumbers() As List(Of List(Of String))
        Dim adapterInfo As New List(Of List(Of String))

        ' Try to find a functioning network adapter and network
        Dim allInterfaces As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces()
        For Each adapter In allInterfaces
            If adapter.OperationalStatus = OperationalStatus.Up Then
                Dim adapterProperties = adapter.GetIPProperties()
                Dim ipv4Address As String = ""
                Dim ipv6ScopeId As String = ""
                For Each ip In adapterProperties.UnicastAddresses
                    ' Once both values are known, the address loop stops. A link-local address
                    ' seen before any IPv4 address only records the scope, and the search goes on.
                    If (ip.Address.IsIPv6LinkLocal) Then
                        ipv6ScopeId = ip.Address.ScopeId.ToString    ' "13"; the adapter number
                        If ipv4Address = "" Then
                            Continue For
                        Else
                            Exit For
                        End If
                    ElseIf ip.Address.AddressFamily <> AddressFamily.InterNetworkV6 Then
                        ' Any non-IPv6 address counts. Before the scope id is found, a later IPv4
                        ' address replaces an earlier one; after it is found, the first IPv4
                        ' address ends the loop.
                        ipv4Address = ip.Address.ToString
                        If ipv6ScopeId <> "" Then
                            Exit For
                        End If
                    End If
                Next
                If (ipv4Address <> "") AndAlso (ipv6ScopeId <> "") Then
                    Dim addresses As New List(Of String)
                    addresses.Add(ipv4Address)
                    addresses.Add(ipv6ScopeId)
                    adapterInfo.Add(addresses)
                End If
            End If
        Next

        If adapterInfo.Count = 0 Then
            ShowMessage("Scanning for boards on the local subnets will not work.", vbCritical, "Failed to Determine Local Subnets")
        End If

        Return adapterInfo
    End Function


    Private Function canConnectViaSSH(ByVal ip As String) As Boolean
        ' IPAddress.Parse sits outside the Try, so the argument must be an address literal. A
        ' scoped address such as fe80::1%3 is accepted, and the socket is created for its address
        ' family.
        Dim address As Net.IPAddress = Net.IPAddress.Parse(ip)
        Dim clientSocket = New TcpClient(address.AddressFamily)
        Try
            ' Success means something accepts connections on TCP port 22. The connection is closed
            ' at once, without any SSH exchange.
            clientSocket.Connect(address, 22)
            clientSocket.Close()
            Return True
        Catch ex As Exception
            clientSocket.Close()
            Return False
        End Try
    End Function

    Private Sub bgw_ScanForBoards_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bgw_ScanForBoards.DoWork
        ' Clears the ARP cache first, so the table read later lists the hosts that answered this
        ' scan's pings. If the process cannot start, a note says cached entries may be used.
        Dim clearStartInfo As New ProcessStartInfo("cmd.exe", "/c arp -d *") With {
            .Verb = "runas",
            .UseShellExecute = False,
            .CreateNoWindow = True
        }
        Dim clearProcess As New Process With {.StartInfo = clearStartInfo}
        Try
            clearProcess.Start()
        Catch ex As Exception
            ' Not a problem, other than we might need to run the discovery twice to get a correct result.
            ' This needs to be resolved once Fusionscope no longer assumes DHCP devices should be on 192.168.1.*
            ShowMessage("Using cached network data - you might have to scan the network twice to get accurate results.", vbInformation, "Unable to clear Network Cache")
        End Try

        ' Each adapter's first three octets form the subnet prefix. Hosts 1 to 254 are pinged
        ' twice over, all at once as separate tasks with a 500 ms timeout each. The pings only
        ' fill the ARP cache; their results are ignored.
        For Each adapterSubnetInfo In networkAdapterInfo
            Dim subnetPrefix As String = Regex.Matches(adapterSubnetInfo(0), "[0-9][0-9]*\.[0-9][0-9]*\.[0-9][0-9]*\.")(0).Value
            For pass = 1 To 2
                ' We're pinging the entire subnet, it's much faster that way.
                ' Also fill the local IP address' entry into the arp cache
                Dim pingTasks As New List(Of Tasks.Task)
                For Each host In Enumerable.Range(1, 254)
                    pingTasks.Add(Tasks.Task.Factory.StartNew(Sub()
                                                                  Try
                                                                      My.Computer.Network.Ping(subnetPrefix & host, 500)
                                                                  Catch ex As Exception
                                                                      ' In .NET >=3.5 failed contact simply results in an exception, not a simple 'success/fail'
                                                                  End Try
                                                              End Sub))
                Next
                ' Waits in 100 ms slices, so a cancel from MainForm_FormClosing ends the worker
                ' without waiting for the remaining pings.
                While Not (Tasks.Task.WaitAll(pingTasks.ToArray, 100))
                    If bgw_ScanForBoards.CancellationPending Then
                        Exit Sub
                    End If
                End While
            Next
        Next

        ' Read ARP table
        Dim arpInfo As String = ""
        Dim arpStartInfo As New ProcessStartInfo("cmd.exe", "/c arp -a") With {
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .CreateNoWindow = True
        }
        Dim arpProcess As New Process With {.StartInfo = arpStartInfo}
        arpProcess.Start()
        Using arpTable As StreamReader = arpProcess.StandardOutput
            arpInfo = arpTable.ReadToEnd
        End Using

        ' arp -a prints one line per cached host. Lines that contain the board MAC prefix, written
        ' with dashes, name the boards' IP addresses.
        For Each arpLine In arpInfo.Split({Environment.NewLine}, System.StringSplitOptions.RemoveEmptyEntries)
            If arpLine.Contains(BOUNDARY_DEVICES_MAC.Replace(":", "-")) Then
                Dim deviceIP As String = Regex.Replace(arpLine, " *([0-9.]*).*", "$1")
                updateStatusText("Getting info from " & deviceIP & "…", False)
                ' Boards are queried one after another. A host that does not accept connections on
                ' port 22 is skipped without a query.
                If canConnectViaSSH(deviceIP) Then

                    Dim buildInfo As Dictionary(Of String, String) = GetBuildInformation(deviceIP)
                    ' The user may have closed the form during the long SSH query; no rows are
                    ' added then.
                    If Not (Visible) Then
                        Exit Sub
                    End If
                    If buildInfo.Count > 0 Then
                        addBoardToList(buildInfo)
                    End If

                End If
                If bgw_ScanForBoards.CancellationPending Then
                    Exit Sub
                End If
            End If
        Next
        ' Re-enables the controls once every ARP line has been handled; the cancel exits above
        ' skip this call.
        ResetUI()

    End Sub


    ''' <summary>
    ''' Follows the shell until the board stops answering on SSH, usually after a reboot command.
    ''' Each non-blank chunk of output is appended to the caller's log through the ByRef parameter.
    ''' Each pass reads for 100 ms, probes port 22 with a fresh TCP connection, and sleeps 200 ms.
    ''' </summary>
    Private Sub WaitForConnectionToClose(ByRef sshClient As Renci.SshNet.SshClient, ByRef sshShellStream As Renci.SshNet.ShellStream, ByRef outputToAppendTo As String)

        sshClient.KeepAliveInterval = New TimeSpan(-1)  ' we want a permanently open connection from now on

        Dim deviceIP As String = sshClient.ConnectionInfo.Host

        While sshClient.IsConnected

            Dim output As String = sshShellStream.Expect(resultRx, TimeSpan.FromMilliseconds(100))
            ' Chunks that hold only line breaks are dropped, so the log holds just real output.
            If Not (IsNothing(output)) AndAlso output.Replace(vbCrLf, "").Length > 0 Then
                outputToAppendTo &= output
                Console.WriteLine(output)
            End If

            ' Check if SSH connetion was closed while we are monitoring the ShellStream.
            ' If the connection was closed, we will appear to 'hang' waiting for a response i.e. the connection was closed on the other end and we do not know about it.
            If Not (canConnectViaSSH(deviceIP)) Then
                ' Connection was closed in the background; break out of loop
                Exit While
            End If
            Thread.Sleep(200)
        End While
        ' Closes this side of the connection so WaitForConnectionOrTimeout can later reconnect the
        ' same client.
        If (sshClient.IsConnected) Then
            sshClient.Disconnect()
        End If
    End Sub

    ''' <summary>
    ''' Blocks until the board accepts SSH again, then reconnects sshClient with its existing
    ''' ConnectionInfo so callers keep using the same client. Each port probe is followed by a 10 ms
    ''' sleep, and every 100 probes count as one second. After that, each connect attempt counts one
    ''' more, all against timeoutSecs.
    ''' </summary>
    Private Function WaitForConnectionOrTimeout(ByRef sshClient As Renci.SshNet.SshClient, ByVal timeoutSecs As Integer) As Boolean
        ' Returns True on timeout
        ' Returns False on successful reconnect
        Dim counter As Integer = 0

        Dim sshConnection As Renci.SshNet.ConnectionInfo = sshClient.ConnectionInfo
        Dim deviceIP = sshConnection.Host

        While Not (canConnectViaSSH(deviceIP))
            counter += 1
            ' The '/' operator divides as Double. With timeoutSecs 90, the method gives up at the
            ' 9001st failed probe, because 9001 / 100 = 90.01, which is more than 90.
            If counter / 100 > timeoutSecs Then
                Return True
            End If
            Thread.Sleep(10)
        End While

        ' This costs about 1 second (sleep between each connect is necessary, else the unprivileged port numbers count down quickly while trying to connect)
        ' TimeoutSecs might be off by the time we exited the other loop above.
        counter = CInt(counter / 100)

        ' The counter now holds seconds; for example, 2000 probes become 20. With a 90 s budget,
        ' that leaves up to 70 connect attempts of one second each.
        sshConnection.Timeout = New TimeSpan(0, 0, 1)   ' Connect one sec timeout
        Dim shortLivedClient As New Renci.SshNet.SshClient(sshConnection)
        ' A short-lived client confirms that an SSH login works, not just that the port is open,
        ' before the main client reconnects.
        While Not (shortLivedClient.IsConnected)
            Try
                shortLivedClient.Connect()
            Catch ex As Exception
                ' Try again after a second, which the counter below counts.
                Thread.Sleep(1000)
            End Try
            counter += 1
            If counter > timeoutSecs Then
                shortLivedClient.Dispose()
                Return True
            End If
        End While
        shortLivedClient.Disconnect()
        shortLivedClient.Dispose()

        ' Reconnects the caller's client; an exception here propagates to the caller's Try.
        sshClient.Connect()

        Return False

    End Function

    ''' <summary>
    ''' Full image upgrade. It uploads the image by SFTP, runs the upgrade script as root, and
    ''' follows the board through its reboots into recovery and back. If the data partition is
    ''' absent, it repartitions the SD card, then waits for the startup script and refreshes the
    ''' grid row. Every failure path shows a message and resets the UI, and the output of all steps
    ''' is collected in outputFromCommand for the log dialogs.
    ''' </summary>
    Private Sub bgw_Update_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bgw_Update.DoWork

        ' Uploading the image file via SFTP
        updateStatusText("Uploading System Image…", False)

        Dim authMethod As New Renci.SshNet.PasswordAuthenticationMethod(USERNAME, PASSWORD)
        Dim sshConnection As New Renci.SshNet.ConnectionInfo(currentIP, USERNAME, authMethod)

        ' The SFTP client and the SSH client below share this ConnectionInfo, both targeting
        ' currentIP.
        Using sftpClient As New Renci.SshNet.SftpClient(sshConnection)
            Try

                sftpClient.Connect()
                Using imageStream As FileStream = File.OpenRead(OpenFileDialog1.FileName)
                    ' The relative name places the file in the SFTP session's starting directory,
                    ' which the mv below expects to be /home/uscope. True overwrites an earlier
                    ' upload.
                    sftpClient.UploadFile(imageStream, "rootfs.ext2.gz", True)
                End Using
                sftpClient.Disconnect()

            Catch ex As Exception
                ShowMessage("Failed to upload system image:" & vbCrLf & vbCrLf & ex.Message, vbCritical, "Upgrade Failed")
                ResetUI()
                Exit Sub
            End Try
        End Using

        ' Executing the upgrade script
        updateStatusText("Upgrading System…", False)

        Dim outputFromCommand As String = ""

        Using sshClient As New Renci.SshNet.SshClient(sshConnection)

            Try
                sshClient.Connect()

                If (sshClient.IsConnected) Then

                    Using sshShell As Renci.SshNet.ShellStream = sshClient.CreateShellStream(My.Application.Info.AssemblyName, 120, 40, 800, 600, 1024)
                        If (GetOutputFromShellCommand(sshShell, "su").Contains("Password:")) Then
                            GetOutputFromShellCommand(sshShell, ROOT_PWD)
                            ' Root is needed to move the image to / and to run the upgrade script.
                            outputFromCommand &= GetOutputFromShellCommand(sshShell, "mv /home/uscope/rootfs.ext2.gz /")
                            updateStatusText("Preparing recovery partition…", False)

                            ' The upgrade script's output up to its first prompt, within 200 ms,
                            ' joins the log. WaitForConnectionToClose then collects the rest until
                            ' the board stops answering on port 22.
                            outputFromCommand &= GetOutputFromShellCommand(sshShell, "/root/upgrade_system")
                            WaitForConnectionToClose(sshClient, sshShell, outputFromCommand)
                        End If
                    End Using

                    ' Board is now rebooting into recovery mode
                    updateStatusText("Booting into recovery partition…", False)
                    ' Allows 90 s for the board to come back in the recovery system. On timeout,
                    ' the log can be viewed and copied.
                    If WaitForConnectionOrTimeout(sshClient, 90) Then
                        ' Reboot timeout
                        If (ShowMessage("Unable to reconnect to the board - failed to boot into recovery partition.",
                                        vbCritical Or vbYesNo, "Upgrade Failed",
                                        {"Close", "Show Log"}) = MsgBoxResult.No) Then
                            If (ShowMessage(outputFromCommand, vbInformation Or vbYesNo, "Upgrade Log", {"Close", "Copy"}) = MsgBoxResult.No) Then
                                CopyTextToClipboard(outputFromCommand)
                            End If
                        End If
                        ResetUI()
                        ' Exit Try leaves through End Using and ends the method, skipping the
                        ' success message.
                        Exit Try
                    End If

                    ' Board has successfully rebooted into recovery mode – upgrade from recovery to main partition now.
                    updateStatusText("Upgrading image on main partition…", False)
                    ' No command is sent here: the recovery system proceeds without input, and
                    ' this shell only records its output until the board reboots.
                    Using sshShell As Renci.SshNet.ShellStream = sshClient.CreateShellStream(My.Application.Info.AssemblyName, 120, 40, 800, 600, 1024)
                        WaitForConnectionToClose(sshClient, sshShell, outputFromCommand)
                    End Using

                    ' Board is now rebooting into mains partition
                    updateStatusText("Rebooting into main partition…", False)
                    ' A second 90 s wait, this time for the upgraded main partition.
                    If WaitForConnectionOrTimeout(sshClient, 90) Then
                        ' Reboot timeout
                        If (ShowMessage("Unable to reconnect to the board - failed to boot into upgraded partition.",
                                        vbCritical Or vbYesNo, "Upgrade Failed",
                                        {"Close", "Show Log"}) = MsgBoxResult.No) Then
                            If (ShowMessage(outputFromCommand, vbInformation Or vbYesNo, "Upgrade Log", {"Close", "Copy"}) = MsgBoxResult.No) Then
                                CopyTextToClipboard(outputFromCommand)
                            End If
                        End If
                        ResetUI()
                        Exit Try
                    End If

                    ' FY3 and later C/SOMs expose an extra storage partition past the root partition (last partition)
                    Dim needsUpdatePartitionScheme As Boolean = False
                    ' If /mnt/data is absent from the df output, the repartitioning steps run.
                    Using sshCmd As Renci.SshNet.SshCommand = sshClient.RunCommand("df")
                        needsUpdatePartitionScheme = Not (sshCmd.Result.Contains("/mnt/data"))
                    End Using

                    ' Update partitioning scheme on SD card
                    If (needsUpdatePartitionScheme) Then
                        Using sshShell As Renci.SshNet.ShellStream = sshClient.CreateShellStream(My.Application.Info.AssemblyName, 120, 40, 800, 600, 1024)
                            If (GetOutputFromShellCommand(sshShell, "su").Contains("Password:")) Then
                                GetOutputFromShellCommand(sshShell, ROOT_PWD)

                                ' Boots from mmc1 first for the repartitioning step. setup_sdcard
                                ' runs during that boot, and the mmc0-first order is written back
                                ' before the final reboot.
                                GetOutputFromShellCommand(sshShell, "fw_setenv boot_targets mmc1 mmc0 sata0 usb0")
                                GetOutputFromShellCommand(sshShell, "reboot")
                                WaitForConnectionToClose(sshClient, sshShell, outputFromCommand)

                                updateStatusText("Rebooting to change SD Card partitioning scheme…", False)
                                ' Same 90 s reconnect rule as above; a timeout ends the method
                                ' after the log dialogs.
                                If WaitForConnectionOrTimeout(sshClient, 90) Then
                                    ' Reboot timeout
                                    If (ShowMessage("Unable to reconnect to the board - failed to boot into recovery partition.",
                                                    vbCritical Or vbYesNo, "Upgrade Failed",
                                                    {"Close", "Show Log"}) = MsgBoxResult.No) Then
                                        If (ShowMessage(outputFromCommand, vbInformation Or vbYesNo, "Upgrade Log", {"Close", "Copy"}) = MsgBoxResult.No) Then
                                            CopyTextToClipboard(outputFromCommand)
                                        End If
                                    End If
                                    ResetUI()
                                    Exit Try
                                End If

                                ' Board has successfully rebooted into storage partitioning changing mode
                                Using sshShell2 As Renci.SshNet.ShellStream = sshClient.CreateShellStream(My.Application.Info.AssemblyName, 120, 40, 800, 600, 1024)
                                    If (GetOutputFromShellCommand(sshShell2, "su").Contains("Password:")) Then
                                        GetOutputFromShellCommand(sshShell2, ROOT_PWD)

                                        updateStatusText("Upgrading partitioning scheme on SD card…", False)
                                        ' The setup script's output up to its first prompt, within
                                        ' 200 ms, is added to the log.
                                        outputFromCommand &= GetOutputFromShellCommand(sshShell2, "/root/setup_sdcard")
                                        GetOutputFromShellCommand(sshShell2, "fw_setenv boot_targets mmc0 mmc1 sata0 usb0")
                                        GetOutputFromShellCommand(sshShell2, "reboot")
                                        WaitForConnectionToClose(sshClient, sshShell2, outputFromCommand)

                                        ' Board is now rebooting into mains partition
                                        updateStatusText("Rebooting into main partition…", False)
                                        If WaitForConnectionOrTimeout(sshClient, 90) Then
                                            ' Reboot timeout
                                            If (ShowMessage("Unable to reconnect to the board - failed to boot into upgraded partition.",
                                                            vbCritical Or vbYesNo, "Upgrade Failed",
                                                            {"Close", "Show Log"}) = MsgBoxResult.No) Then
                                                If (ShowMessage(outputFromCommand, vbInformation Or vbYesNo, "Upgrade Log", {"Close", "Copy"}) = MsgBoxResult.No) Then
                                                    CopyTextToClipboard(outputFromCommand)
                                                End If
                                            End If
                                            ResetUI()
                                            Exit Try
                                        End If
                                    End If
                                End Using
                            End If
                        End Using
                    End If
                End If

                updateStatusText("Starting state machines…", False)
                Using sshShell As Renci.SshNet.ShellStream = sshClient.CreateShellStream(My.Application.Info.AssemblyName, 120, 40, 800, 600, 1024)
                    ' Repeats pidof until it prints no process ID, that is, until no S95uscope
                    ' process remains. Only then is the board refreshed. The loop has no upper
                    ' limit on tries.
                    While Not (GetOutputFromShellCommand(sshShell, "/bin/pidof S95uscope").StartsWith("~"))
                        Thread.Sleep(100)
                        Application.DoEvents()
                    End While
                End Using
                ' GetBuildInformation opens its own connection, so this one is closed first.
                sshClient.Disconnect()

                ' Refreshes through currentIP. updateBoardInfo sets ipUpdated, which decides
                ' whether the message mentions a new address.
                Dim boardInfo As Dictionary(Of String, String) = GetBuildInformation(currentIP)
                If boardInfo.Count > 0 Then
                    updateBoardInfo(boardInfo)
                End If
                ResetUI()
                ' The buttons are Close and Show Log. Show Log (No) opens the collected output
                ' with a Copy option.
                If ShowMessage("Upgrade completed successfully" & If(boardInfo.Count > 0 AndAlso ipUpdated, vbCrLf & vbCrLf & "IP Address changed to " & boardInfo("ipAddress"), ""),
                               vbInformation Or vbYesNo,
                               "Upgrade Complete",
                               {"Close", "Show Log"}) = MsgBoxResult.No Then
                    If ShowMessage(outputFromCommand, vbInformation Or vbYesNo, "Upgrade Log", {"Close", "Copy"}) = MsgBoxResult.No Then
                        CopyTextToClipboard(outputFromCommand)
                    End If
                End If
                Exit Sub

            Catch ex As Exception
                ShowMessage("Failure during upgrade process:" & vbCrLf & vbCrLf & ex.Message, vbCritical, "Upgrade Failed")
                ResetUI()
                Exit Sub
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Queries one board and adds or updates its row. The argument list holds the address, a
    ''' display name (empty when there is none), and an optional third item that, when True, updates
    ''' the selected row instead of adding one.
    ''' </summary>
    Private Sub bgw_GetBoardInfo_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bgw_GetBoardInfo.DoWork
        Dim context As List(Of Object) = e.Argument

        Dim deviceIP As String = context(0)
        Dim deviceName As String = context(1)
        ' context(2) is TriState.True (-1) from the Update menu, which converts to True; a
        ' two-item list means add.
        Dim updateExistingBoard As Boolean = context.Count > 2 AndAlso context(2)

        ' '%' scopes are cut from the status text, so "fe80::1%3" with the name "som1" shows as
        ' "som1 (fe80::1)".
        updateStatusText(If(updateExistingBoard, "Updating info for ", "Getting info from ") & If(deviceName = "", deviceIP.Split("%").First, deviceName & " (" & deviceIP.Split("%").First & ")") & "…", False)

        Try
            ' A 200 ms ping filters out absent hosts before the slower SSH query. Exceptions,
            ' including ping failures, are swallowed.
            If My.Computer.Network.Ping(deviceIP, 200) Then
                Dim buildInfo As Dictionary(Of String, String) = GetBuildInformation(deviceIP)
                If Not (Me.Visible) Then
                    Exit Sub
                End If
                If buildInfo.Count > 0 Then
                    If updateExistingBoard Then
                        updateBoardInfo(buildInfo)
                    Else
                        addBoardToList(buildInfo)
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reboots one board as root, waits up to 60 s for SSH to return, waits for the startup script
    ''' and refreshes the selected row. A success message appears only when the board's IPv4 address
    ''' changed.
    ''' </summary>
    Private Sub bgw_Reboot_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgw_Reboot.DoWork

        Dim context As List(Of Object) = e.Argument

        Dim deviceIP As String = context(0)
        Dim deviceName As String = context(1)

        updateStatusText("Rebooting " & If(deviceName = "", deviceIP.Split("%").First, deviceName & " (" & deviceIP.Split("%").First & ")") & "…", False)

        Dim authMethod As New Renci.SshNet.PasswordAuthenticationMethod(USERNAME, PASSWORD)
        Dim sshConnection As New Renci.SshNet.ConnectionInfo(deviceIP, USERNAME, authMethod)
        Using sshClient As New Renci.SshNet.SshClient(sshConnection)

            Try
                sshClient.Connect()
                If (sshClient.IsConnected) Then
                    Dim outputFromCommand As String = ""

                    Using sshShell As Renci.SshNet.ShellStream = sshClient.CreateShellStream(My.Application.Info.AssemblyName, 120, 40, 800, 600, 1024)
                        If (GetOutputFromShellCommand(sshShell, "su").Contains("Password:")) Then
                            GetOutputFromShellCommand(sshShell, ROOT_PWD)

                            ' The reply to reboot is not checked; the next call waits for the
                            ' board to drop its connection.
                            GetOutputFromShellCommand(sshShell, "reboot")
                            WaitForConnectionToClose(sshClient, sshShell, outputFromCommand)

                            ' Board is now rebooting
                            If WaitForConnectionOrTimeout(sshClient, 60) Then
                                ' Reboot timeout
                                ShowMessage("Unable to reconnect to the board after reboot.",
                                            vbCritical, "Reboot Failed",
                                            {"Close"})
                                ResetUI()
                            Else
                                ' Reconnecting may take up to a minute; if the form was closed
                                ' meanwhile, nothing more is done.
                                If Not (Visible) Then
                                    Exit Sub
                                End If

                                updateStatusText("Starting state machines…", False)
                                Using sshShell2 As Renci.SshNet.ShellStream = sshClient.CreateShellStream(My.Application.Info.AssemblyName, 120, 40, 800, 600, 1024)
                                    While Not (GetOutputFromShellCommand(sshShell2, "/bin/pidof S95uscope").StartsWith("~"))
                                        Thread.Sleep(100)
                                        Application.DoEvents()
                                    End While
                                End Using
                                sshClient.Disconnect()

                                ' The same deviceAddress as the reboot, so a scoped IPv6 address
                                ' reaches the board even if its IPv4 address changed.
                                Dim boardInfo As Dictionary(Of String, String) = GetBuildInformation(deviceIP)
                                If Not (Visible) Then
                                    Exit Sub
                                End If
                                If boardInfo.Count > 0 Then
                                    updateBoardInfo(boardInfo)
                                End If
                                ' ipUpdated is read after updateBoardInfo set it for this refresh.
                                ' The log offered here holds the shell output gathered while the
                                ' board shut down.
                                If boardInfo.Count > 0 AndAlso ipUpdated AndAlso ShowMessage("Reboot completed successfully" & vbCrLf & vbCrLf & "IP Address changed to " & boardInfo("ipAddress"),
                                           vbInformation Or vbYesNo,
                                           "Reboot Complete",
                                           {"Close", "Show Log"}) = MsgBoxResult.No Then
                                    If ShowMessage(outputFromCommand, vbInformation Or vbYesNo, "Upgrade Log", {"Close", "Copy"}) = MsgBoxResult.No Then
                                        CopyTextToClipboard(outputFromCommand)
                                    End If
                                End If
                            End If
                        End If
                    End Using
                End If
            Catch ex As Exception
                ShowMessage("Failure during reboot process:" & vbCrLf & vbCrLf & ex.Message, vbCritical, "Reboot Failed")
                ResetUI()
                Exit Sub
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Runs the board's binaries update script as root with the chosen revisions, waits for the
    ''' startup script and refreshes the row. No completion message follows; btnUpgrade_Click resets
    ''' the UI when the worker ends.
    ''' </summary>
    Private Sub bgw_UpdateBinaries_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgw_UpdateBinaries.DoWork
        Dim revisions As List(Of String) = e.Argument

        updateStatusText("Updating binaries from Subversion…", False)
        Dim authMethod As New Renci.SshNet.PasswordAuthenticationMethod(USERNAME, PASSWORD)
        Dim sshConnection As New Renci.SshNet.ConnectionInfo(currentIP, USERNAME, authMethod)

        Using sshClient As New Renci.SshNet.SshClient(sshConnection)

            Try
                sshClient.Connect()
                If (sshClient.IsConnected) Then
                    Using sshShell As Renci.SshNet.ShellStream = sshClient.CreateShellStream(My.Application.Info.AssemblyName, 120, 40, 800, 600, 1024)
                        If (GetOutputFromShellCommand(sshShell, "su").Contains("Password:")) Then
                            GetOutputFromShellCommand(sshShell, ROOT_PWD)

                            ' Each revision is quoted, and an empty one adds nothing. Trim removes
                            ' the trailing spaces, so with no revisions chosen the script runs
                            ' without arguments. Output is read for up to 2 s.
                            GetOutputFromShellCommand(sshShell, ("/root/update_qd_binaries " & QuoteShellArgument(revisions(0)) & " " & QuoteShellArgument(revisions(1))).Trim, 2000)
                            If Not (Visible) Then
                                Exit Sub
                            End If

                            updateStatusText("Starting state machines…", False)
                            Using sshShell2 As Renci.SshNet.ShellStream = sshClient.CreateShellStream(My.Application.Info.AssemblyName, 120, 40, 800, 600, 1024)
                                While Not (GetOutputFromShellCommand(sshShell2, "/bin/pidof S95uscope").StartsWith("~"))
                                    Thread.Sleep(100)
                                    Application.DoEvents()
                                End While
                            End Using

                            ' Refreshes through the same currentIP used for the update.
                            Dim boardInfo As Dictionary(Of String, String) = GetBuildInformation(currentIP)
                            If Not (Visible) Then
                                Exit Sub
                            End If
                            If boardInfo.Count > 0 Then
                                updateBoardInfo(boardInfo)
                            End If

                        End If
                    End Using
                End If
            Catch ex As Exception
                ShowMessage("Failure during update process:" & vbCrLf & vbCrLf & ex.Message, vbCritical, "Update Failed")
                ResetUI()
                Exit Sub
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' A disabled button passes mouse moves to its parent, so this form handler shows the reason
    ''' stored in btnUpgrade.Tag while the pointer is over any child that has a tooltip, and hides
    ''' it elsewhere. While the button is enabled, its tooltip is empty and the handler returns at
    ''' once.
    ''' </summary>
    Private Sub MainForm_MouseMove(sender As Object, e As MouseEventArgs) Handles MyBase.MouseMove
        If IsNothing(sender) OrElse btnUpgrade.Enabled Then Exit Sub
        Dim childAtPoint As Control = DirectCast(sender, Control).GetChildAtPoint(e.Location)
        If IsNothing(childAtPoint) Then
            ToolTip1.Hide(btnUpgrade)
        Else
            If (ToolTip1.GetToolTip(childAtPoint) <> "") Then
                ' The tooltip is placed at the button's centre.
                ToolTip1.Show(btnUpgrade.Tag, btnUpgrade, btnUpgrade.Width / 2, btnUpgrade.Height / 2)
            Else
                ToolTip1.Hide(btnUpgrade)
            End If
        End If
    End Sub

    ' Mark boards with unknown hardware addresses in the dgBoardList.
    Private Sub dgBoardList_CellPainting(ByVal sender As Object, ByVal e As DataGridViewCellPaintingEventArgs) Handles dgBoardList.CellPainting
        ' Header cells have RowIndex -1 and are skipped, and only macID cells are recoloured. The
        ' cell text is lowercased before the comparison, so an uppercase MAC with the prefix still
        ' counts as a board.
        If e.RowIndex >= 0 Then
            If e.ColumnIndex.Equals(dgBoardList.Columns("macID").Index) AndAlso Not (dgBoardList.Rows.Item(e.RowIndex).Cells("macID").Value.ToString.ToLower.StartsWith(BOUNDARY_DEVICES_MAC)) Then
                e.CellStyle.ForeColor = Color.Red
                e.CellStyle.SelectionForeColor = Color.DarkSalmon
            End If
        End If
    End Sub

End Class
