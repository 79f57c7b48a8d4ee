Imports System.IO

''' <summary>Runs inside the stand-in LAN (test.sh), against the sample boards.</summary>
Public Class BoardTests

    ''' <summary>
    ''' Runs once, before the first test of this class uses the type. The thread pool minimum
    ''' applies to the whole process, so any test class that runs afterwards starts with it too.
    ''' </summary>
    Shared Sub New()
        ' All 254 pings of a sweep at once, so that a scan takes seconds.
        Threading.ThreadPool.SetMinThreads(300, 300)
    End Sub

    ''' <summary>
    ''' Calls the form's non-public GetBuildInformation through Lan.Run's reflection with the
    ''' address as its only argument, and converts the returned Object to the dictionary of key to
    ''' text. The wrong-password test expects an empty dictionary, not Nothing, when the board
    ''' cannot be read.
    ''' </summary>
    Private Shared Function BuildInfo(form As MainForm, address As String) As Dictionary(Of String, String)
        Return Lan.Run(form, "GetBuildInformation", address)
    End Function

    ''' <summary>Shows 001, which scans the stand-in LAN, and selects the row of that address.</summary>
    Private Shared Function Scanned(form As MainForm, Optional address As String = Lan.Board1) As DataGridViewRow
        form.Show()
        ' A single DoEvents pass has to be enough for the rows to be in the grid. If no row
        ' carries the address, First throws InvalidOperationException.
        Application.DoEvents()
        Dim row = form.dgBoardList.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells("ipAddress").Value) = address)
        ' The current cell is set and the row is selected, so the row counts as chosen both
        ' through CurrentCell or CurrentRow and through SelectedRows.
        form.dgBoardList.CurrentCell = row.Cells("ipAddress")
        row.Selected = True
        Return row
    End Function

    <Fact>
    Public Sub GetBuildInformation_FillsEveryKeyOfTheRow()
        ' Using disposes the form even when an assertion throws, so a failing test leaves no
        ' window behind for the next one.
        Using form As New MainForm
            Dim info = BuildInfo(form, Lan.Board1)
            ' Each key is checked with ContainsKey first, with the key as the failure message. A
            ' missing key is then named, instead of surfacing as a KeyNotFoundException in the
            ' lookups below.
            For Each key In {"Build", "canUpdate", "VersionInfo", "hwVersions", "fwVersions", "boardType", "hostname", "ipAddress", "IPv6", "macID"}
                Assert.True(info.ContainsKey(key), key)
            Next
            ' These values are board 1's sample state. Every test that changes that state does so
            ' through a Lan, which writes the saved file back on dispose, so the values hold
            ' whatever test ran before.
            Assert.Equal("4410", info("Build"))
            Assert.Equal("1", info("canUpdate"))
            Assert.Equal("csom_fy3", info("boardType"))
            Assert.Equal("fs-chamber-01", info("hostname"))
            Assert.Equal("00:19:B8:0A:00:21", info("macID"))
            Assert.Equal("fe80::219:b8ff:fe0a:21", info("IPv6"))
            Assert.Contains("--- ./SEM/SEMServer ---", info("VersionInfo"))
            Assert.StartsWith("AFM board rev:003", info("hwVersions"))

            ' Through the link-local address the board is asked for its IPv4 address.
            Dim adapters As List(Of List(Of String)) = Lan.Run(form, "GetLocalGatewayAndAdapterNumbers")
            ' adapters(0)(1) is the second string of the first entry that
            ' GetLocalGatewayAndAdapterNumbers returns. Appended after "%", it gives the
            ' link-local address the scope that an fe80:: address needs to be reachable. The board
            ' answering there must report board 1's IPv4 address.
            Assert.Equal(Lan.Board1, BuildInfo(form, info("IPv6") & "%" & adapters(0)(1))("ipAddress"))
            ' Of two reported addresses, the one that answers.
            Using lanState As New Lan
                ' The value is raw JSON, so it keeps its own quotes. The board now reports a
                ' second address, and the lookup must still come back with Board1.
                lanState.SetState(1, "extra_ipv4", """10.213.77.99""")
                Assert.Equal(Lan.Board1, BuildInfo(form, info("IPv6") & "%" & adapters(0)(1))("ipAddress"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub GetBuildInformation_WrongPasswordOrRefusedShellGivesEmptyResult()
        ' This Lan saves no board up front. SetState saves each board's file the first time it
        ' changes it, so both boards are put back on dispose.
        Using lanState As New Lan, form As New MainForm
            ' Board 2 is read once before anything changes, as a baseline, so the later empty
            ' result for board 2 can only come from the password change.
            Assert.NotEmpty(BuildInfo(form, Lan.Board2))
            lanState.SetState(1, "pty", "false")
            Assert.Empty(BuildInfo(form, Lan.Board1))
            ' Only board 2's password changes. Board 1 stays broken through pty until the Lan is
            ' disposed.
            lanState.SetState(2, "password", """another""")
            Assert.Empty(BuildInfo(form, Lan.Board2))
        End Using
    End Sub

    <Fact>
    Public Sub CanUpdate_GivesTheFirstReasonAndDisablesUpgrade()
        Using form As New MainForm
            Dim reasons As New List(Of String)
            ' Each change gets its own Lan scope, so the state is put back before the next change
            ' and each result stands for one fault alone.
            For Each change In {({"fw_setenv", "false"}), ({"calibrations", "false"}), ({"board", """Bad CRC"""}), ({"partition", """recovery"""}), ({"update_qd_binaries", "false"})}
                Using lanState As New Lan
                    lanState.SetState(1, change(0), change(1))
                    reasons.Add(BuildInfo(form, Lan.Board1)("canUpdate"))
                End Using
            Next
            ' The first four changes each give a text and the last gives the code 2, in the order
            ' of the list above. Board 1 with no change gives "1", as the first test shows.
            Assert.Equal({"'fw_setenv' missing", "Flash not initialized", "Bootlader environment corrupt", "Board is booted into recovery partition", "2"}, reasons.ToArray)

            ' Board 2's sample state gives "Flash not initialized" in the scan. Selecting it must
            ' disable Upgrade and show that reason in the tooltip, after a fixed first line and
            ' vbCrLf.
            Scanned(form, Lan.Board2)
            Assert.False(form.btnUpgrade.Enabled)
            Assert.Equal("Cannot upgrade System" & vbCrLf & "Flash not initialized", form.ToolTip1.GetToolTip(form.btnUpgrade))
        End Using
    End Sub

    <Fact>
    Public Sub Scan_ListsExactlyTheTwoBoards()
        Using form As New MainForm
            Scanned(form)
            ' The rows are sorted by address text, so the comparisons do not depend on the order
            ' in which the boards answered. After the sort, rows(1) is Board2.
            Dim rows = form.dgBoardList.Rows.Cast(Of DataGridViewRow).OrderBy(Function(r) CStr(r.Cells("ipAddress").Value)).ToList
            Assert.Equal({Lan.Board1, Lan.Board2}, rows.Select(Function(r) CStr(r.Cells("ipAddress").Value)).ToArray)
            Assert.Equal({"00:19:B8:0A:00:21", "00:19:B8:0A:00:22"}, rows.Select(Function(r) CStr(r.Cells("macID").Value)).ToArray)
            Assert.Equal({"1", "Flash not initialized"}, rows.Select(Function(r) CStr(r.Cells("canUpdate").Value)).ToArray)
            Assert.Equal("fe80::219:b8ff:fe0a:22", rows(1).Cells("IPv6").Value)
            ' The locked window shows every listed board in full.
            Assert.Equal(2, form.dgBoardList.DisplayedRowCount(False))
        End Using
    End Sub

    <Fact>
    Public Sub LastBoard_IsListedFromQDServersIniWithoutScan()
        ' The ini is written beside the executable before the form is shown. Finally deletes it
        ' even when an assertion fails, because a leftover file would change the start of every
        ' later test.
        Dim ini = Path.Combine(My.Application.Info.DirectoryPath, "QDServers.ini")
        File.WriteAllLines(ini, {"[Server]", "HostName=10.213.77.23"})
        Try
            Using form As New MainForm
                form.Show()
                Application.DoEvents()
                ' Exactly one row means the form listed the ini's host without scanning. That host
                ' is neither Board1 nor Board2, and its MAC differs from theirs.
                Assert.Equal(1, form.dgBoardList.Rows.Count)
                Assert.Equal("52:54:00:3C:00:23", form.dgBoardList.Rows(0).Cells("macID").Value)
            End Using
        Finally
            File.Delete(ini)
        End Try
    End Sub

    <Fact>
    Public Sub UpdateInfo_RefreshesTheScannedRowThroughItsLinkLocalAddress()
        Using lanState As New Lan, form As New MainForm
            Dim row = Scanned(form)
            ' The build is changed only after the scan, so the row can show 4420 only if Update
            ' asks the board again.
            lanState.SetState(1, "build", """4420""")
            ' The handler is invoked by reflection, with the menu as sender and click args built
            ' around ctxtMenu_Update, as a click on that item would pass them.
            Lan.Run(form, "contextMenu_ItemClicked", form.ctxtMenu, New ToolStripItemClickedEventArgs(form.ctxtMenu_Update))
            Assert.Equal("4420", row.Cells("build").Value)
        End Using
    End Sub

    <Fact>
    Public Sub VersionInfo_ListsSoftwareAndBoardsAndCopiesIt()
        Using form As New MainForm
            Scanned(form)
            ' Answer is armed before the click, because PerformClick does not return while the
            ' modal box is open. The timer clicks Copy, and the text is then read from the
            ' clipboard.
            Lan.Answer("Copy")
            form.btnVersions.PerformClick()
            Dim text = Clipboard.GetText()
            Assert.StartsWith("** Kernel Image r4410" & vbCrLf & vbCrLf & "** SOFTWARE", text)
            Assert.Contains("* Chamber" & vbCrLf & "ChamberServer: Version 2.4 (SVN r4987)", text)
            Assert.EndsWith("** BOARDS (HW/FW)" & vbCrLf & vbCrLf & "AFM: Rev 3/SVN r4801" & vbCrLf & "SEM: Rev 2/SVN r4799" & vbCrLf, text)

            ' The firmware script timed out.
            Scanned(form).Cells("fwVersions").Value = ""
            ' Only the grid cell was cleared and the board's state is untouched, yet the boards
            ' section must turn into the failure text.
            Lan.Answer("Copy")
            form.btnVersions.PerformClick()
            Assert.EndsWith("** BOARDS (HW/FW)" & vbCrLf & vbCrLf & "FAILED TO READ BOARD INFO", Clipboard.GetText())

            ' Board 2, as scanned and with no cell changed, must give the same failure text.
            Scanned(form, Lan.Board2)
            Lan.Answer("Copy")
            form.btnVersions.PerformClick()
            Assert.EndsWith("** BOARDS (HW/FW)" & vbCrLf & vbCrLf & "FAILED TO READ BOARD INFO", Clipboard.GetText())
        End Using
    End Sub

End Class
