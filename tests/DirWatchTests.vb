''' <summary>
''' The disk-space watch (DirWatch with one row per DynDir path) and the MpfMgr window.
''' </summary>
Public Class DirWatchTests

    ''' <summary>
    ''' Starts from three registered paths, a thresholds file and a deleted third folder. It then
    ''' checks each row's figures, warning colour, error text and messages, and that thresholds are
    ''' kept. It also checks that tooltips follow the language and that a path click opens its hint
    ''' box.
    ''' </summary>
    <Fact>
    Public Sub RowsShowTheSpaceWarnOnceKeepThresholdsAndHintAtTheirPath()
        Ui.Run(Sub()
                   DynDirHost.Register()
                   ' The thresholds file sits beside the DynDir configuration, one "name=value"
                   ' line per path in row order. Both values are set high enough that the test
                   ' expects row 0's bar to start red.
                   Dim sThresholds As String = Path.Combine(Path.GetDirectoryName(DynDirHost.CfgFile), "DirWatch.txt")
                   File.WriteAllText(sThresholds, "g7one=999999" & vbCrLf & "g7two=999999")
                   ' Removing the third path's folder makes its row unreachable, so that row is
                   ' expected to show an error text beginning "3: ", and one message is expected
                   ' to name the path.
                   Directory.Delete(DynDir.GetDirPath(2), True)
                   Dim lsMsgs As New List(Of String)
                   Dim sLangFile As String = AccVbLib.AccVbLib.AccVb_BasePathLanguageFiles & "GaldeLia.xx-XX.lang"
                   ' Only messages whose module name starts with "Dateipfad" are counted, so
                   ' messages from other parts of the library do not disturb the counts checked
                   ' below.
                   Dim h As AccVbLib.AccVbLib.evMsgEventHandler = Sub(sender As Object, ByRef e As AccVbLib.AccVbLib.MsgEventArgs) If e.sModule.StartsWith("Dateipfad") Then lsMsgs.Add(e.sMsg)
                   AddHandler AccVbLib.AccVbLib.evMsg, h
                   Try
                       DirWatchInfoButton.PerformClick()
                       Assert.True(DirWatch.Visible)
                       ' WaitFor polls until all three rows exist (one per registered path), row 0
                       ' has its capacity and row 2 shows its error, because the rows fill in
                       ' after the window opens.
                       Assert.True(WaitFor(Function() DirWatch.Controls.Count = 3 AndAlso Row(0, "tbCapacity").Text <> "" AndAlso Row(2, "tbError").Visible))
                       ' Of all drives whose root is a prefix of the first path, the longest root
                       ' is the most specific mount. Its size is expected in units of 1024³ bytes
                       ' rounded to three places, e.g. 500107862016 bytes gives 465.762.
                       Dim oDrive = DriveInfo.GetDrives.Where(Function(d) DynDir.GetDirPath(0).StartsWith(d.RootDirectory.FullName)).OrderBy(Function(d) d.RootDirectory.FullName.Length).Last
                       Assert.Equal(CStr(Math.Round(oDrive.TotalSize / 1024D / 1024 / 1024, 3)), Row(0, "tbCapacity").Text)
                       Assert.Equal(Color.Red, Row(0, "pb").BackColor)
                       Assert.StartsWith("3: ", Row(2, "tbError").Text)
                       ' The error text lies over the row's boxes and bar.
                       Assert.Equal(0, Row(2, "tbError").Parent.Controls.GetChildIndex(Row(2, "tbError")))
                       ' The count is taken before any threshold changes, so the two extra
                       ' messages expected later can be told apart from these.
                       Assert.Equal(3, lsMsgs.Count)
                       Assert.Contains(lsMsgs, Function(s) s.Contains(DynDir.GetDirPath(2)) AndAlso s.Contains("nicht erreichbar"))
                       ' A threshold typed into the box and one dragged on the bar are kept.
                       Row(1, "tbThreshold").Text = "0"
                       Dim pb As Control = Row(0, "pb")
                       ' A left-button move at the bar's full client width acts as a drag; the
                       ' assert expects it to set row 0's threshold to "0", like the value typed
                       ' into row 1.
                       Raise(pb, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 1, pb.ClientRectangle.Width, 1, 0))
                       Assert.Equal("0", Row(0, "tbThreshold").Text)
                       ' The file is rewritten after the change rather than at once, hence the
                       ' polling; both rows are written in row order, joined by CRLF.
                       Assert.True(WaitFor(Function() File.ReadAllText(sThresholds).StartsWith("g7one=0" & vbCrLf & "g7two=0")))
                       ' The next refresh gives the all-clear once for each, and no repeated error.
                       Assert.True(WaitFor(Function() Row(1, "pb").BackColor = Color.Yellow, 35))
                       ' Exactly two new messages are expected, one per row, and none for the
                       ' still-missing third folder.
                       Assert.True(WaitFor(Function() lsMsgs.Count = 5, 3))
                       Assert.Contains(lsMsgs, Function(s) s.Contains("besteht nicht mehr"))
                       ' After a language change the rows show the new language's texts.
                       Dim oRow As Object = Row(0, "tbPath").Parent
                       ' Late binding through Object reaches the row's ToolTip1 member without
                       ' naming the row's type.
                       Dim oTip As ToolTip = oRow.ToolTip1
                       ' A minimal language file with a version line and one entry, which the
                       ' assert below expects as the path box tooltip.
                       File.WriteAllText(sLangFile, "Version=2.0.5.6" & vbCrLf & "65=Pfadtext" & vbCrLf)
                       ' Changing the specifier updates the tooltip of the open row without
                       ' reopening the window.
                       AccVbLib.AccVbLib.AccVb_LanguageSpecifier = "xx-XX"
                       Assert.Equal("Pfadtext", oTip.GetToolTip(Row(0, "tbPath")))
                       AccVbLib.AccVbLib.AccVb_LanguageSpecifier = "de-DE"
                       Assert.StartsWith("Dieses Verzeichnis", oTip.GetToolTip(Row(0, "tbPath")))
                       ' A click on the path shows the hint for its change mode.
                       AnswerMsgBox("OK")
                       AccVbLib.AccVbLib.AccVb_SilentMode = False
                       Raise(Row(0, "tbPath"), "OnClick", EventArgs.Empty)
                       Assert.Equal("Hinweise zur Konfiguration des Dateipfades " & DynDir.GetDirPath(0), LastMsgBoxTitle)
                   Finally
                       ' The language, silent mode, language file and handler are global to the
                       ' test process, so they are restored even when an assert fails.
                       AccVbLib.AccVbLib.AccVb_SilentMode = True
                       AccVbLib.AccVbLib.AccVb_LanguageSpecifier = "de-DE"
                       File.Delete(sLangFile)
                       RemoveHandler AccVbLib.AccVbLib.evMsg, h
                   End Try
               End Sub)
    End Sub

    <Fact>
    Public Sub MpfMgrSaysItIsNotActivated()
        Ui.Run(Sub()
                   MpfMgr.Show()
                   Assert.Equal("MpfMgr is not activated", MpfMgr.Controls.Find("rtb", True)(0).Text)
                   ' An empty queue info is expected while the manager is inactive.
                   Assert.Equal("", MpfMgr.QueueInfo)
                   MpfMgr.Hide()
               End Sub)
    End Sub

    ''' <summary>
    ''' A control of the DirWatch row of the DynDir path with that index.
    ''' </summary>
    Private Shared Function Row(ByVal iIdx As Integer, ByVal sName As String) As Control
        ' A row is a direct child of DirWatch whose Tag holds its path index, so every direct
        ' child needs a numeric Tag. Find searches nested controls, and (0) takes the first match.
        Dim oRow As Control = DirWatch.Controls.Cast(Of Control).First(Function(c) CInt(c.Tag) = iIdx)
        Return oRow.Controls.Find(sName, True)(0)
    End Function

End Class

''' <summary>
''' GaldeLia's example, started as the README starts it.
''' </summary>
Public Class ExampleTests

    <Fact>
    Public Sub Example_RegistersItsFoldersAndKeepsItsFilesBelowTheFirst()
        ' The example's build output is reached by going four folders up from the test output
        ' folder.
        Dim sExe As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "examples", "GaldeLiaExample", "bin", "Debug", "net48", "GaldeLiaExample.exe"))
        Dim sBin As String = Path.GetDirectoryName(sExe)
        ' Removing the example's configuration makes it start from its own defaults.
        File.Delete(Path.Combine(sBin, "DirStruct.txt"))
        ' A short random folder name keeps runs from seeing each other's files.
        Dim sName As String = "t" & Guid.NewGuid.ToString("N").Substring(0, 8)
        ' The two folder arguments are relative and quoted, so the example registers them below
        ' its own folder.
        Using p As Process = Process.Start(New ProcessStartInfo("mono", """" & sExe & """ ""data\" & sName & "\one"" ""data\" & sName & "\two""") With {.UseShellExecute = False})
            Dim sParams As String = Path.Combine(sBin, "data", sName, "one", "params.txt")
            Dim dtLimit As Date = Now.AddSeconds(20)
            ' Polls every 100 ms for up to 20 s until the params file exists and starts with
            ' "laststart=".
            Do Until (File.Exists(sParams) AndAlso File.ReadAllText(sParams).StartsWith("laststart=")) OrElse Now > dtLimit
                Threading.Thread.Sleep(100)
            Loop
            ' The running state is read before Kill, so the assert reflects whether the example
            ' was still alive and had not exited early.
            Dim bRunning As Boolean = Not p.HasExited
            p.Kill()
            Assert.True(bRunning)
            Assert.StartsWith("laststart=", File.ReadAllText(sParams))
            ' The second registered folder must have been created as well, though nothing is
            ' written to it.
            Assert.True(Directory.Exists(Path.Combine(sBin, "data", sName, "two")))
        End Using
    End Sub

End Class
