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

End Class
