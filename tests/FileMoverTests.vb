Imports AccVbLib.ctlLed.LEDSTATUS

''' <summary>
''' FileMover's jobs, run through its main window as a user runs it.
''' </summary>
Public Class FileMoverTests

    <Fact>
    Public Sub StartFillsTheBoxesChecksTheOptionsAndRunsTheClock()
        Ui.Run(Sub()
                   FileMoverHost.Main()
                   ' The three boxes are filled from the command line FileMoverHost sets, with the
                   ' two destination roots joined by "|".
                   Assert.Equal(sSrc, Ctl(Of TextBox)("tbSrcPath").Text)
                   Assert.Equal(sDst1 & "|" & sDst2, Ctl(Of TextBox)("tbDstPath").Text)
                   Assert.Equal(sStatus, Ctl(Of TextBox)("tbTargetDirForStatusMsgFiles").Text)
                   Assert.True(Ctl(Of CheckBox)("chbMoveFiles").Checked AndAlso Ctl(Of CheckBox)("chbSyncDirs").Checked AndAlso Ctl(Of CheckBox)("chbAutoReconnect").Checked)
                   Dim sClock As String = Ctl(Of Label)("labClock").Text
                   ' A change of the clock text within the limit shows the clock timer is running.
                   Assert.True(WaitFor(Function() Ctl(Of Label)("labClock").Text <> sClock, 3))
                   Assert.Matches("^\d\d:\d\d:\d\d$", Ctl(Of Label)("labClock").Text)
                   ' The log is expected to already hold a critical error from the 'Multipler
                   ' Dateizugriff' module once the window has started.
                   Assert.Contains("Critical error from module 'Multipler Dateizugriff'", File.ReadAllText(LogMgr.LogFilePathName))
               End Sub)
    End Sub

    <Fact>
    Public Sub NewFilesAreMovedBelowEveryDestinationAndListedUntilDone()
        Ui.Run(Sub()
                   FileMoverHost.Main()
                   ' Monitor reads the system monitor form, so that form must be among the open
                   ' forms; the snapshot lets the test see its counters change later.
                   Dim sCopied As String = Monitor()
                   File.WriteAllText(Path.Combine(sSrc, "new.txt"), "1")
                   ' A file in the existing sub folder checks that the folder part of the path is
                   ' kept below every destination.
                   File.WriteAllText(Path.Combine(sSrc, "sub2", "deep.txt"), "2")
                   Dim lb As ListBox = Ctl(Of ListBox)("lbFilesToMove")
                   ' A queued file is listed while it waits, so the list is checked before the
                   ' file disappears from the source.
                   Assert.True(WaitFor(Function() lb.Items.Cast(Of Object).Any(Function(o) o.ToString.Contains("deep.txt"))))
                   Assert.True(WaitFor(Function() Not File.Exists(Path.Combine(sSrc, "sub2", "deep.txt")) AndAlso Not File.Exists(Path.Combine(sSrc, "new.txt"))))
                   ' Every destination root gets its own copy with the same relative path.
                   For Each sDst As String In {sDst1, sDst2}
                       Assert.Equal("1", File.ReadAllText(Path.Combine(sDst, "new.txt")))
                       Assert.Equal("2", File.ReadAllText(Path.Combine(sDst, "sub2", "deep.txt")))
                   Next
                   ' The list empties only once all moves are done.
                   Assert.True(WaitFor(Function() lb.Items.Count = 0))
                   Assert.True(WaitFor(Function() Monitor() <> sCopied, 3))
                   ' A copy that fails for one destination (a plain file where its folder belongs)
                   ' leaves the file in the source.
                   File.WriteAllText(Path.Combine(sDst2, "blocked"), "")
                   Directory.CreateDirectory(Path.Combine(sSrc, "blocked"))
                   ' WaitFor with a condition that never holds is a plain pause, letting the new
                   ' folder be seen before the file arrives in it.
                   WaitFor(Function() False, 1)
                   File.WriteAllText(Path.Combine(sSrc, "blocked", "kept.txt"), "3")
                   ' The first destination still receives the file.
                   Assert.True(WaitFor(Function() File.Exists(Path.Combine(sDst1, "blocked", "kept.txt"))))
                   Assert.True(WaitFor(Function() lb.Items.Count = 0))
                   ' Because one destination failed, the source copy is kept.
                   Assert.Equal("3", File.ReadAllText(Path.Combine(sSrc, "blocked", "kept.txt")))
               End Sub)
    End Sub

    <Fact>
    Public Sub FilesThereAtTheStartAreMovedByTheFirstFileSync()
        Ui.Run(Sub()
                   FileMoverHost.Main()
                   ' The file written before start is moved by the first sync alone, without any
                   ' new-file event.
                   Assert.True(WaitFor(Function() File.Exists(Path.Combine(sDst1, "old", "pre.txt")) AndAlso Not File.Exists(Path.Combine(sSrc, "old", "pre.txt"))))
                   Assert.Equal("before start", File.ReadAllText(Path.Combine(sDst1, "old", "pre.txt")))
                   Assert.Matches("^LastFileSync: \d{4}-\d\d-\d\d \d\d:\d\d:\d\d OK$", Ctl(Of Label)("labLastFileSync").Text)
                   ' LED 2 is the one this test ties to the file sync state.
                   Assert.Equal(LEDSTATUS_GREEN, Led(2))
                   ' A source root that cannot be read shows its error instead of OK.
                   Dim sPlain As String = Path.Combine(NewDir("FileSync"), "plain")
                   File.WriteAllText(sPlain, "")
                   Dim tbSrc As TextBox = Ctl(Of TextBox)("tbSrcPath")
                   tbSrc.Text = sSrc & "|" & sPlain
                   ' Ticking both options again is how the test makes the window take up the
                   ' changed source box.
                   Ctl(Of CheckBox)("chbMoveFiles").Checked = True : Ctl(Of CheckBox)("chbSyncDirs").Checked = True
                   ' The LED is expected to turn disconnected, and the label then names the
                   ' unreadable root instead of OK.
                   Assert.True(WaitFor(Function() Led(2) = LEDSTATUS_DISCONNECTED))
                   Assert.Contains(sPlain, Ctl(Of Label)("labLastFileSync").Text)
                   ' Restoring the single source and ticking the options again brings the LED back
                   ' to green for later tests.
                   tbSrc.Text = sSrc
                   Ctl(Of CheckBox)("chbMoveFiles").Checked = True : Ctl(Of CheckBox)("chbSyncDirs").Checked = True
                   Assert.True(WaitFor(Function() Led(2) = LEDSTATUS_GREEN))
               End Sub)
    End Sub

    <Fact>
    Public Sub DestinationFoldersAreMirroredIntoTheSource()
        Ui.Run(Sub()
                   FileMoverHost.Main()
                   ' The destination tree from FileMoverHost is mirrored into the source.
                   Assert.True(WaitFor(Function() Directory.Exists(Path.Combine(sSrc, "tree", "leaf"))))
                   Assert.Matches("^LastDirSync: .* OK$", Ctl(Of Label)("labLastDirSync").Text)
                   Assert.Equal(LEDSTATUS_GREEN, Led(3))
                   ' A folder made in the second destination must also appear in the source.
                   Directory.CreateDirectory(Path.Combine(sDst2, "made"))
                   Assert.True(WaitFor(Function() Directory.Exists(Path.Combine(sSrc, "made"))))
                   ' The monitor must show a non-zero created-directories count, i.e. the mirror
                   ' was counted.
                   Assert.True(WaitFor(Function() Monitor().Contains("Directories created: ") AndAlso Not Monitor().Contains("Directories created: 0"), 3))
               End Sub)
    End Sub

    <Fact>
    Public Sub LedsGreenWhileFoldersAnswerAndAReconnectAfterOneWentAway()
        Ui.Run(Sub()
                   FileMoverHost.Main()
                   ' The LEDs' states are added to the failure message so that a timeout shows
                   ' what they were.
                   Assert.True(WaitFor(Function() Led(0) = LEDSTATUS_GREEN AndAlso Led(1) = LEDSTATUS_GREEN, 15), "green at first " & Led(0).ToString & Led(1).ToString)
                   ' The LED turns disconnected together with evTestFileTimeOver, which frmMain logs.
                   Dim fTimeOvers = Function() Split(File.ReadAllText(LogMgr.LogFilePathName), "m_oDirWatchDst_evTestFileTimeOver").Length
                   Dim fReconnects = Function() Split(File.ReadAllText(LogMgr.LogFilePathName), "Reconnect starts...").Length
                   Dim iTimeOvers As Integer = fTimeOvers()
                   Dim iReconnects As Integer = fReconnects()
                   ' A plain file in its place: the folder cannot be made while it is there.
                   Dim chbAutoReconnect As CheckBox = Ctl(Of CheckBox)("chbAutoReconnect")
                   ' Auto reconnect is off before the folder goes away, so no reconnect can happen
                   ' during this phase.
                   chbAutoReconnect.Checked = False
                   Directory.Delete(sDst2, True)
                   File.WriteAllText(sDst2, "")
                   ' Either the LED or a new logged time-over counts as the disconnect.
                   Assert.True(WaitFor(Function() Led(1) = LEDSTATUS_DISCONNECTED OrElse fTimeOvers() > iTimeOvers, 15), "disconnected")
                   ' Without AutoReconnect the LED stays disconnected and nothing is rebuilt.
                   WaitFor(Function() False, 1)
                   ' Both values are read before auto reconnect is switched back on, so they show
                   ' the state without it.
                   Dim eLed As ctlLed.LEDSTATUS = Led(1)
                   Dim iReconnectsNow As Integer = fReconnects()
                   chbAutoReconnect.Checked = True
                   Assert.Equal(LEDSTATUS_DISCONNECTED, eLed)
                   Assert.Equal(iReconnects, iReconnectsNow)
                   ' Once it is on again, a reconnect must be logged within the limit.
                   Assert.True(WaitFor(Function() fReconnects() > iReconnects, 5), "reconnect")
                   ' The rebuilt watch without a watcher fails only after the test's time limit (10 s).
                   iReconnects = fReconnects()
                   WaitFor(Function() False, 5)
                   ' Over the pause at most one more reconnect may be logged.
                   Assert.InRange(fReconnects() - iReconnects, 0, 1)
                   ' Removing the file lets the folder be made again, after which LED 1 must turn
                   ' green and the folder exist.
                   File.Delete(sDst2)
                   Assert.True(WaitFor(Function() Led(1) = LEDSTATUS_GREEN AndAlso Directory.Exists(sDst2), 30), "green again " & Led(1).ToString)
                   ' LED 0 must have stayed green throughout.
                   Assert.Equal(LEDSTATUS_GREEN, Led(0))
               End Sub)
    End Sub

    <Fact>
    Public Sub RoutineCallFilesAlarmFilesAndTheMessageBox()
        Ui.Run(Sub()
                   FileMoverHost.Main()
                   ' Counts status files named by kind followed by "_".
                   Dim fCount = Function(sKind As String) Directory.GetFiles(sStatus, sKind & "_*").Length
                   Assert.True(WaitFor(Function() fCount("RoutineCall") >= 1, 3))
                   Dim iCalls As Integer = fCount("RoutineCall")
                   ' An interval of 2 minutes means the next routine call is due within 2 × 60 =
                   ' 120 seconds, which the new file must state.
                   Ctl(Of TextBox)("tbRoutineCallIntervalMin").Text = "2"
                   Assert.True(WaitFor(Function() fCount("RoutineCall") = iCalls + 1, 3))
                   ' Max takes the greatest file name, which the test uses as the newest file.
                   Assert.Contains("NextCallWithinSec=120", File.ReadAllText(Directory.GetFiles(sStatus, "RoutineCall_*").Max))
                   Dim iAlarms As Integer = fCount("Alarm")
                   ' A warning must not add an alarm file.
                   AccVb_Msg(Nothing, AccVbLib.AccVbLib.MSGLEVEL.MSGLEVEL_WARNING, "TestModule", "only a warning")
                   Assert.Equal(iAlarms, fCount("Alarm"))
                   ' An error is shown in the message box as time, module, text and hint on
                   ' separate lines, and it adds one alarm file with the same content on one line.
                   AccVb_Msg(Nothing, AccVbLib.AccVbLib.MSGLEVEL.MSGLEVEL_ERR, "TestModule", "went wrong", "do this")
                   Assert.Matches("^\d\d:\d\d:\d\d Error from module 'TestModule'" & vbCrLf & "went wrong" & vbCrLf & "do this$", Ctl(Of TextBox)("tbMsg").Text)
                   Assert.Equal(iAlarms + 1, fCount("Alarm"))
                   Assert.Contains("Error from module 'TestModule': went wrong, do this", File.ReadAllText(Directory.GetFiles(sStatus, "Alarm_*").Max))
               End Sub)
    End Sub

    <Fact>
    Public Sub LogFileAndLogWindowWithTheSelectedTypes()
        Ui.Run(Sub()
                   FileMoverHost.Main()
                   ' Only the selected log type reaches the log file; the other is dropped.
                   LogMgr.LogMsg("LogTest", "selected type 6", 6)
                   LogMgr.LogMsg("LogTest", "unselected type 8", 8)
                   Dim sLog As String = File.ReadAllText(LogMgr.LogFilePathName)
                   Assert.Contains("selected type 6", sLog)
                   Assert.DoesNotContain("unselected type 8", sLog)
                   Click("cbShowLog")
                   Assert.True(frmLogWin.Visible)
                   ' The log window's selection list shows item 8 unchecked and item 17 checked.
                   Assert.False(frmLogWin.clbLogSelection.GetItemChecked(8))
                   Assert.True(frmLogWin.clbLogSelection.GetItemChecked(17))
                   ' The log window text is filled after it opens, hence the polling.
                   Assert.True(WaitFor(Function() frmLogWin.tbLog.Text.Contains("selected type 6"), 3))
                   frmLogWin.Hide()
               End Sub)
    End Sub

    <Fact>
    Public Sub SystemMonitorShowsItsFiguresAndTheLogTheMemory()
        Ui.Run(Sub()
                   FileMoverHost.Main()
                   Ctl(Of Button)("cbShowSystemMonitor").PerformClick()
                   ' The monitor window is looked up among the open forms after the click; First
                   ' throws if none is open.
                   Dim frm As Form = Application.OpenForms.OfType(Of FileMover.frmSystemMonitor).First
                   Assert.True(frm.Visible)
                   Assert.True(WaitFor(Function() Monitor().Contains("Files deleted: "), 3))
                   ' Every figure line must be present, in this order, with numbers.
                   Assert.Matches("Elapsed operating time: \d\d:\d\d hh:mm\r?\nReactivity level: \d+%\r?\nGC.TotalMemory: \d+ MB\r?\nDirectories created: \d+\r?\nFiles copied: \d+\r?\nFiles deleted: \d+", Monitor())
                   ' The memory figures are written to the log, not only to the window.
                   Assert.Matches("RAM: MemoryLoad=\d+%" & vbCrLf & "VirtAvail=\d+MB", File.ReadAllText(LogMgr.LogFilePathName))
                   frm.Hide()
               End Sub)
    End Sub

    <Fact>
    Public Sub ObjectsAndPendingWindowsListTheirObjects()
        Ui.Run(Sub()
                   FileMoverHost.Main()
                   Click("cbObjMgr")
                   Assert.True(ObjectMgr.Visible)
                   ' The object manager must list the directory watch on the source folder.
                   Assert.True(WaitFor(Function() ObjectMgr.lb.Items.Cast(Of String).Any(Function(s) s.StartsWith("GaldeLia.cDirWatch(" & sSrc)), 3))
                   ' A new shared parameter file is expected to appear in the pending-objects
                   ' list.
                   Dim oPending As New cSharedParamFile(Path.Combine(NewDir("Pending"), "p.txt"))
                   Click("cbShowPendingObjects")
                   Assert.True(PendingObjects.Visible)
                   Assert.True(WaitFor(Function() PendingObjects.lb.Items.Contains(oPending.ToString), 3))
                   ' The object is marked for disposal before Dispose, leaving nothing behind for
                   ' other tests.
                   oPending.MarkForDispose()
                   oPending.Dispose()
                   ObjectMgr.Hide() : PendingObjects.Hide()
               End Sub)
    End Sub

    <Fact>
    Public Sub HelpWindowLinkStartsTheBrowser()
        Ui.Run(Sub()
                   FileMoverHost.Main()
                   ' A browser on the PATH that notes the address it got.
                   Dim sBin As String = NewDir("Help")
                   Dim sNote As String = Path.Combine(sBin, "address.txt")
                   File.WriteAllText(Path.Combine(sBin, "IExplore.exe"), "#!/bin/sh" & vbLf & "echo ""$@"" > '" & sNote & "'" & vbLf)
                   ' The script must be executable before the window tries to start it.
                   Process.Start("chmod", "+x " & Path.Combine(sBin, "IExplore.exe")).WaitForExit()
                   Environment.SetEnvironmentVariable("PATH", sBin & ":" & Environment.GetEnvironmentVariable("PATH"))
                   Click("cbShowHelp")
                   Dim frm As frmPopupMsg = Application.OpenForms.OfType(Of frmPopupMsg).Last
                   Assert.True(frm.Visible)
                   Assert.Contains("--> https://docs.example/FileMover.pdf", frm.rtb.Text)
                   ' Raising the link event directly stands in for a click on the link in the
                   ' text.
                   Raise(frm.rtb, "OnLinkClicked", New LinkClickedEventArgs("https://docs.example/FileMover.pdf"))
                   ' The browser runs in its own process, so the note file is polled.
                   Assert.True(WaitFor(Function() File.Exists(sNote) AndAlso File.ReadAllText(sNote).Contains("https://docs.example/FileMover.pdf")))
                   frm.Close()
               End Sub)
    End Sub

    <Fact>
    Public Sub DroppedFoldersFillTheBoxJoinedByBars()
        Ui.Run(Sub()
                   FileMoverHost.Main()
                   Dim tb As TextBox = Ctl(Of TextBox)("tbDstPath")
                   Dim oData As New DataObject(DataFormats.FileDrop, {sDst2, sDst1})
                   Dim e As New DragEventArgs(oData, 0, 0, 0, DragDropEffects.All, DragDropEffects.None)
                   ' Dragging over the box must offer all effects for a file drop.
                   Raise(tb, "OnDragOver", e)
                   Assert.Equal(DragDropEffects.All, e.Effect)
                   Raise(tb, "OnDragDrop", e)
                   ' Dropped folders are joined by "|" in the order given, so the second
                   ' destination comes first here.
                   Assert.Equal(sDst2 & "|" & sDst1, tb.Text)
                   ' The usual order is restored for the other tests.
                   tb.Text = sDst1 & "|" & sDst2
               End Sub)
    End Sub

    <Fact>
    Public Sub ClosingAsksNoKeepsFileMoverYesEndsIt()
        Ui.Run(Sub()
                   Dim frm As Form = FileMoverHost.Main()
                   ' The queued "No" answers the close question, so the window must stay open and
                   ' undisposed.
                   AnswerMsgBox("No")
                   frm.Close()
                   Assert.True(frm.Visible AndAlso Not frm.IsDisposed)
                   Assert.Contains("User has cancelled 'Wollen Sie", File.ReadAllText(LogMgr.LogFilePathName))
               End Sub)
        ' The "Yes" case ends the program, so it runs in a separate process, and its output is
        ' checked for the confirmation and the end.
        Dim sOut As String = Program.RunSelf("filemover-yes", NewDir("Closing"))
        Assert.Contains("User has confirmed 'Wollen Sie", sOut)
        Assert.Contains("Terminating ", sOut)
    End Sub

    ''' <summary>
    ''' The system monitor's text.
    ''' </summary>
    Private Shared Function Monitor() As String
        ' Looks up the system monitor among the open forms; (0) takes the first control named
        ' "rtb".
        Return Application.OpenForms.OfType(Of FileMover.frmSystemMonitor).First.Controls.Find("rtb", True)(0).Text
    End Function

End Class
