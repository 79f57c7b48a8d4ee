Imports System.ComponentModel
Imports System.IO
Imports System.IO.Compression

''' <summary>Reboot, image upgrade and binaries update, inside the stand-in LAN (test.sh).</summary>
Public Class UpgradeTests

    ''' <summary>
    ''' This is the same pool minimum as in BoardTests. It is set again here because this class may
    ''' run first or alone.
    ''' </summary>
    Shared Sub New()
        Threading.ThreadPool.SetMinThreads(300, 300)
    End Sub

    ''' <summary>Shows 001 with that board as the last one used, so that it is listed without a scan.</summary>
    Private Shared Function Listed(form As MainForm, address As String) As DataGridViewRow
        Dim ini = Path.Combine(My.Application.Info.DirectoryPath, "QDServers.ini")
        ' The file holds only a HostName line, without a section header. It is deleted right after
        ' the first DoEvents, so it counts only for this Show and the later tests start without
        ' it.
        File.WriteAllLines(ini, {"HostName=" & address})
        form.Show()
        Application.DoEvents()
        File.Delete(ini)
        ' Rows(0) is the board from the ini, the only row when no scan has run.
        Dim row = form.dgBoardList.Rows(0)
        row.Selected = True
        ' As btnUpgrade_Click sets it: the link-local address with the adapter's scope.
        Lan.SetField(form, "currentIP", row.Cells("IPv6").Value & "%" & Lan.Run(form, "GetAdapterNumberForAddress", address))
        Return row
    End Function

    Private Shared Sub RunWorker(worker As BackgroundWorker, Optional argument As Object = Nothing)
        ' The worker is started and then the test thread waits, pumping messages. The worker's
        ' events marshalled to this thread, and any boxes they show, run during DoEvents, and the
        ' 50 ms sleep keeps the loop from spinning.
        worker.RunWorkerAsync(argument)
        While worker.IsBusy
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While
    End Sub

    ''' <summary>The title of the box that the reboot ends with (Close on completion, OK on failure), or Nothing.</summary>
    Private Shared Function Reboot(form As MainForm) As String
        ' The first answerer confirms the reboot. Whichever of Close or OK appears later ends it,
        ' and those two wait up to 90 s each.
        Lan.Answer("Reboot")
        Dim result = Lan.Answer("Close", 90)
        Dim failure = Lan.Answer("OK", 90)
        Lan.Run(form, "contextMenu_ItemClicked", form.ctxtMenu, New ToolStripItemClickedEventArgs(form.ctxtMenu_Reboot))
        ' Both functions are called once the handler returns, which disposes both timers,
        ' including the one whose box never came. If(closed, failed) takes the Close title when
        ' there is one, and otherwise OK's title or Nothing.
        Dim closed = result(), failed = failure()
        Return If(closed, failed)
    End Function

    <Fact>
    Public Sub Reboot_ComesBackAndRefreshesTheRow()
        Using lanState As New Lan, form As New MainForm
            Dim row = Listed(form, Lan.Board1)
            ' next_ipv4 is the address the board comes back with, so after the reboot the row must
            ' show it instead of Board1.
            lanState.SetState(1, "next_ipv4", """10.213.77.31""")
            Assert.Equal("Reboot Complete", Reboot(form))
            Assert.Equal("10.213.77.31", row.Cells("ipAddress").Value)

            ' Back to the sample's address; a board that keeps its address reboots silently.
            lanState.SetState(1, "next_ipv4", """10.213.77.21""")
            Assert.Equal("Reboot Complete", Reboot(form))
            Assert.Equal(Lan.Board1, row.Cells("ipAddress").Value)
            ' A board without IPv6 support is rebooted through its IPv4 address.
            row.Cells("IPv6").Value = ""
            ' Null means neither a Close nor an OK box appeared during this reboot.
            Assert.Null(Reboot(form))
        End Using
    End Sub

    <Fact>
    Public Sub Reboot_ThatDoesNotComeBackTimesOut()
        Using lanState As New Lan, form As New MainForm
            Listed(form, Lan.Board2)
            ' stays_down keeps board 2 from coming back, so the reboot must end with the OK box
            ' titled Reboot Failed.
            lanState.SetState(2, "stays_down", "true")
            Assert.Equal("Reboot Failed", Reboot(form))
        End Using
        Using form As New MainForm
            ' The Lan has put stays_down back by now. A fresh form polls canConnectViaSSH every
            ' 200 ms until board 2 answers again, so later tests do not start against a board that
            ' is still down.
            While Not CBool(Lan.Run(form, "canConnectViaSSH", Lan.Board2))
                Threading.Thread.Sleep(200)
            End While
        End Using
    End Sub

    Private Shared Function Image(revision As String) As String
        ' The image always has the same name in the temp folder, so each call overwrites the one
        ' before.
        Dim file = Path.Combine(Path.GetTempPath, "rootfs.ext2.gz")
        ' Using disposes in reverse order, writer, then gzip stream, then file, so the text is
        ' flushed and the gzip trailer is written before the file is read.
        Using stream = IO.File.Create(file), zip As New GZipStream(stream, CompressionMode.Compress), text As New StreamWriter(zip)
            text.Write("NAME=Buildroot" & vbLf & "VERSION=2026.02-svn" & revision & vbLf)
        End Using
        Return file
    End Function

    <Theory>
    <InlineData(True, "5001")>
    <InlineData(False, "5002")>
    Public Sub ImageUpgrade_EndsWithTheImagesRevision(dataPartition As Boolean, revision As String)
        Using lanState As New Lan, form As New MainForm
            ' The state is changed before Listed, so the form reads the board as changed.
            ' Afterwards the assertions expect data_partition to be true in both cases, and the
            ' storage-partition step to appear only when it was false.
            lanState.SetState(1, "data_partition", If(dataPartition, "true", "false"))
            Dim row = Listed(form, Lan.Board1)
            ' FileName is set without showing the dialog, and the worker is run directly.
            form.OpenFileDialog1.FileName = Image(revision)
            ' Show Log is clicked on the completion box, then Copy on the log box that follows,
            ' which puts the log on the clipboard.
            Dim result = Lan.Answer("Show Log", 90)
            Lan.Answer("Copy", 90)
            RunWorker(form.bgw_Update)

            Assert.Equal("Upgrade Complete", result())
            Assert.Equal(revision, row.Cells("build").Value)
            Assert.Equal(revision, Lan.GetState(1, "build"))
            Assert.Equal("true", Lan.GetState(1, "data_partition"))
            Assert.Equal("mmc0 mmc1 sata0 usb0", Lan.GetState(1, "boot_targets"))
            Dim log = Clipboard.GetText()
            Assert.Contains("Writing system image to /dev/mmcblk0p1: 100%", log)
            Assert.Equal(Not dataPartition, log.Contains("Creating storage partition"))
        End Using
    End Sub

    <Fact>
    Public Sub ImageUpgrade_CompletesWhenTheBoardCannotBeReadAfterwards()
        ' Board 1 is saved at once because the upgrade itself rewrites its state file, not only
        ' SetState.
        Using lanState As New Lan(1), form As New MainForm
            Listed(form, Lan.Board1)
            form.OpenFileDialog1.FileName = Image("5003")
            Dim result = Lan.Answer("Close", 90)
            Dim failure = Lan.Answer("OK", 90)
            form.bgw_Update.RunWorkerAsync()
            While form.bgw_Update.IsBusy
                ' The login that reads the board after the upgrade fails.
                If form.ttStatusLabel.Text.StartsWith("Starting state machines") AndAlso Lan.GetState(1, "password") <> "another" Then lanState.SetState(1, "password", """another""")
                Application.DoEvents()
                Threading.Thread.Sleep(50)
            End While
            Dim closed = result(), failed = failure()
            ' The title may come from either box, and it must be Upgrade Complete.
            Assert.Equal("Upgrade Complete", If(closed, failed))
            ' Build 5003 in the state file shows the image went in, even though the read
            ' afterwards failed.
            Assert.Equal("5003", Lan.GetState(1, "build"))
        End Using
    End Sub

    <Fact>
    Public Sub BinariesUpdate_PassesTheRevisionsOrNone()
        Using lanState As New Lan(1), form As New MainForm
            Dim row = Listed(form, Lan.Board1)
            ' The argument lists software then firmware. After the run the row's cells must carry
            ' 5100 and 5101.
            RunWorker(form.bgw_UpdateBinaries, New List(Of String) From {"5100", "5101"})
            Assert.Contains("Revision: 5100", CStr(row.Cells("versionInfo").Value))
            Assert.Contains("AFM board fw = 5101", CStr(row.Cells("fwVersions").Value))

            ' With two empty strings, software ends up at 5120 while firmware keeps the 5101 of
            ' the previous run.
            RunWorker(form.bgw_UpdateBinaries, New List(Of String) From {"", ""})
            Assert.Contains("Revision: 5120", CStr(row.Cells("versionInfo").Value))
            Assert.Contains("AFM board fw = 5101", CStr(row.Cells("fwVersions").Value))
        End Using
    End Sub

    <Fact>
    Public Sub Upgrade_IsRefusedWhileParameterToolRuns()
        ' The mutex is created but not owned (False), so only its existence under that name is
        ' what the click is expected to detect. Using closes it, so later tests find no such
        ' mutex.
        Using tool As New Threading.Mutex(False, "AFSEM_ParameterTool"), form As New MainForm
            Dim title = Lan.Answer("OK")
            Lan.Run(form, "btnUpgrade_Click", form.btnUpgrade, EventArgs.Empty)
            Assert.Equal("FusionScope Software is Running", title())
            ' The refused click must have started neither worker.
            Assert.False(form.bgw_Update.IsBusy OrElse form.bgw_UpdateBinaries.IsBusy)
        End Using
    End Sub

End Class
