Imports AccVbLib.ctlLed.LEDSTATUS

''' <summary>
''' FileMover's jobs, run through its main window as a user runs it.
''' </summary>
Public Class FileMoverTests

    <Fact>
    Public Sub F1_StartFillsTheBoxesChecksTheOptionsAndRunsTheClock()
        Ui.Run(Sub()
                   FileMoverHost.Main()
                   Assert.Equal(sSrc, Ctl(Of TextBox)("tbSrcPath").Text)
                   Assert.Equal(sDst1 & "|" & sDst2, Ctl(Of TextBox)("tbDstPath").Text)
                   Assert.Equal(sStatus, Ctl(Of TextBox)("tbTargetDirForStatusMsgFiles").Text)
                   Assert.True(Ctl(Of CheckBox)("chbMoveFiles").Checked AndAlso Ctl(Of CheckBox)("chbSyncDirs").Checked AndAlso Ctl(Of CheckBox)("chbAutoReconnect").Checked)
                   Dim sClock As String = Ctl(Of Label)("labClock").Text
                   Assert.True(WaitFor(Function() Ctl(Of Label)("labClock").Text <> sClock, 3))
                   Assert.Matches("^\d\d:\d\d:\d\d$", Ctl(Of Label)("labClock").Text)
                   Assert.Contains("Critical error from module 'Multipler Dateizugriff'", File.ReadAllText(LogMgr.LogFilePathName))
               End Sub)
    End Sub

    <Fact>
    Public Sub F2_NewFilesAreMovedBelowEveryDestinationAndListedUntilDone()
        Ui.Run(Sub()
                   FileMoverHost.Main()
                   Dim sCopied As String = Monitor()
                   File.WriteAllText(Path.Combine(sSrc, "new.txt"), "1")
                   File.WriteAllText(Path.Combine(sSrc, "sub2", "deep.txt"), "2")
                   Dim lb As ListBox = Ctl(Of ListBox)("lbFilesToMove")
                   Assert.True(WaitFor(Function() lb.Items.Cast(Of Object).Any(Function(o) o.ToString.Contains("deep.txt"))))
                   Assert.True(WaitFor(Function() Not File.Exists(Path.Combine(sSrc, "sub2", "deep.txt")) AndAlso Not File.Exists(Path.Combine(sSrc, "new.txt"))))
                   For Each sDst As String In {sDst1, sDst2}
                       Assert.Equal("1", File.ReadAllText(Path.Combine(sDst, "new.txt")))
                       Assert.Equal("2", File.ReadAllText(Path.Combine(sDst, "sub2", "deep.txt")))
                   Next
                   Assert.True(WaitFor(Function() lb.Items.Count = 0))
                   Assert.True(WaitFor(Function() Monitor() <> sCopied, 3))
               End Sub)
    End Sub

    <Fact>
    Public Sub F3_FilesThereAtTheStartAreMovedByTheFirstFileSync()
        Ui.Run(Sub()
                   FileMoverHost.Main()
                   Assert.True(WaitFor(Function() File.Exists(Path.Combine(sDst2, "old", "pre.txt")) AndAlso Not File.Exists(Path.Combine(sSrc, "old", "pre.txt"))))
                   Assert.Equal("before start", File.ReadAllText(Path.Combine(sDst1, "old", "pre.txt")))
                   Assert.Matches("^LastFileSync: \d{4}-\d\d-\d\d \d\d:\d\d:\d\d OK$", Ctl(Of Label)("labLastFileSync").Text)
                   Assert.Equal(LEDSTATUS_GREEN, Led(2))
               End Sub)
    End Sub

    <Fact>
    Public Sub F4_DestinationFoldersAreMirroredIntoTheSource()
        Ui.Run(Sub()
                   FileMoverHost.Main()
                   Assert.True(WaitFor(Function() Directory.Exists(Path.Combine(sSrc, "tree", "leaf"))))
                   Assert.Matches("^LastDirSync: .* OK$", Ctl(Of Label)("labLastDirSync").Text)
                   Assert.Equal(LEDSTATUS_GREEN, Led(3))
                   Directory.CreateDirectory(Path.Combine(sDst2, "made"))
                   Assert.True(WaitFor(Function() Directory.Exists(Path.Combine(sSrc, "made"))))
                   Assert.True(WaitFor(Function() Monitor().Contains("Directories created: ") AndAlso Not Monitor().Contains("Directories created: 0"), 3))
               End Sub)
    End Sub

    <Fact>
    Public Sub F5_LedsGreenWhileFoldersAnswerAndAReconnectAfterOneWentAway()
        Ui.Run(Sub()
                   FileMoverHost.Main()
                   Assert.True(WaitFor(Function() Led(0) = LEDSTATUS_GREEN AndAlso Led(1) = LEDSTATUS_GREEN, 15))
                   Directory.Delete(sDst2, True)
                   Assert.True(WaitFor(Function() Led(1) = LEDSTATUS_DISCONNECTED, 15))
                   Assert.True(WaitFor(Function() Led(1) = LEDSTATUS_GREEN AndAlso Directory.Exists(sDst2), 15))
                   Assert.Equal(LEDSTATUS_GREEN, Led(0))
               End Sub)
    End Sub

    ''' <summary>
    ''' The system monitor's text.
    ''' </summary>
    Private Shared Function Monitor() As String
        Return Application.OpenForms.OfType(Of FileMover.frmSystemMonitor).First.Controls.Find("rtb", True)(0).Text
    End Function

End Class
