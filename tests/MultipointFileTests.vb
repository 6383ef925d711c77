''' <summary>
''' Multipoint file access through cMultipointFileX and the obsolete cMultipointFileSync.
''' </summary>
Public Class MultipointFileTests

    ''' <summary>
    ''' Each asynchronous reply of one cMultipointFileX becomes a short text "kind eno path", so a
    ''' test can wait for a count, then check order and error numbers; the last read bytes and time,
    ''' the listing and the total size are kept apart for checks.
    ''' </summary>
    Private Class cReplies
        Public WithEvents Mpf As New cMultipointFileX
        Public ReadOnly Replies As New List(Of String)
        Public abyRead() As Byte
        Public dtRead As Date
        Public sDir As String
        Public sFree As String
        Private Sub OnWrite(s As String, lEno As Integer, sErr As String, sUda As String) Handles Mpf.evMpfaWrite
            Replies.Add("wri " & lEno & " " & s)
        End Sub
        Private Sub OnRead(aby() As Byte, s As String, dt As Date, lEno As Integer, sErr As String, sUda As String) Handles Mpf.evMpfaRead
            Replies.Add("rea " & lEno & " " & s) : abyRead = aby : dtRead = dt
        End Sub
        Private Sub OnCopy(s As String, sDst As String, lEno As Integer, sErr As String, sUda As String) Handles Mpf.evMpfaCopy
            ' Copy replies carry the destination and user data instead of the source, so each
            ' target's answer can be told apart.
            Replies.Add("cpy " & lEno & " " & sDst & " " & sUda)
        End Sub
        Private Sub OnDelete(s As String, lEno As Integer, sErr As String, sUda As String) Handles Mpf.evMpfaDelete
            Replies.Add("del " & lEno & " " & s)
        End Sub
        Private Sub OnDir(sData As String, s As String, lEno As Integer, sErr As String, sUda As String) Handles Mpf.evMpfaDir
            Replies.Add("dir " & lEno) : sDir = sData
        End Sub
        Private Sub OnDfs(sApp As String, sDisk As String, sTotal As String, s As String, lEno As Integer, sErr As String, sUda As String) Handles Mpf.evMpfaDiskFreeSpace
            ' Only sTotal is kept, and the test compares it with the drive's TotalSize.
            Replies.Add("dfs " & lEno) : sFree = sTotal
        End Sub
        Public Sub WaitCount(iCount As Integer)
            ' WaitFor pumps the message loop while polling; on timeout the failure message lists
            ' the replies seen so far.
            Assert.True(WaitFor(Function() Replies.Count >= iCount), String.Join(", ", Replies))
        End Sub
    End Class

    <Fact>
    Public Sub WriteReadCopyDirDeleteAndDiskFreeSpaceOnSeveralPaths()
        Ui.Run(Sub()
                   Dim sDir As String = NewDir("Multipoint")
                   Dim sA As String = Path.Combine(sDir, "a.txt"), sB As String = Path.Combine(sDir, "b.txt")
                   Dim o As New cReplies
                   Assert.True(o.Mpf.WriteFile(sA & "|" & sB, Text.Encoding.ASCII.GetBytes("abc"), "u"))
                   ' One write to "a|b" gives one reply per path, in path order, each with error
                   ' number 0.
                   o.WaitCount(2)
                   Assert.Equal({"wri 0 " & sA, "wri 0 " & sB}, o.Replies.ToArray)
                   Assert.Equal("abc", File.ReadAllText(sB))
                   o.Mpf.ReadFile(sA) : o.WaitCount(3)
                   Assert.Equal("abc", Text.Encoding.ASCII.GetString(o.abyRead))
                   Assert.Equal(File.GetLastWriteTimeUtc(sA), o.dtRead)
                   ' Both targets end in "\*", and c2\new does not exist yet; the test expects
                   ' a.txt there afterwards.
                   Dim sCopies As String = sDir & "\c1\*|" & sDir & "\c2\new\*"
                   o.Mpf.CopyFile(sA, sCopies, "copy") : o.WaitCount(5)
                   ' Replies 3 and 4 are the two copy replies; index 4 is the one for c2\new.
                   Assert.Equal("cpy 0 " & sDir & "\c2\new\* copy", o.Replies(4))
                   Assert.Equal("abc", File.ReadAllText(Path.Combine(sDir, "c2", "new", "a.txt")))
                   o.Mpf.DirFiles(Path.Combine(sDir, "*.txt")) : o.WaitCount(6)
                   ' The listing holds bare names separated by vbCrLf; sorting makes the check
                   ' independent of listing order, and the copies in c1 and c2 are outside the
                   ' pattern.
                   Assert.Equal({"a.txt", "b.txt"}, o.sDir.Split({vbCrLf}, StringSplitOptions.None).OrderBy(Function(s) s).ToArray)
                   o.Mpf.DeleteFile(sA) : o.WaitCount(7)
                   Assert.False(File.Exists(sA))
                   o.Mpf.DiskFreeSpace(sDir) : o.WaitCount(8)
                   ' The longest root that prefixes sDir is the drive holding it: with roots "/"
                   ' and "/tmp/", "/tmp/" is chosen.
                   Dim oDrive = DriveInfo.GetDrives.Where(Function(d) sDir.StartsWith(d.RootDirectory.FullName)).OrderBy(Function(d) d.RootDirectory.FullName.Length).Last
                   Assert.Equal(CStr(oDrive.TotalSize), o.sFree)
               End Sub)
    End Sub

    <Fact>
    Public Sub MissingFilesQuotesAndRefusedCommandsGiveTheirErrors()
        Ui.Run(Sub()
                   Dim sDir As String = NewDir("MultipointErrors")
                   Dim o As New cReplies
                   o.Mpf.ReadFile(Path.Combine(sDir, "missing.txt"))
                   o.Mpf.DeleteFile(Path.Combine(sDir, "missing.txt"))
                   o.Mpf.ReadFile(Path.Combine(sDir, "no", "x.txt"))
                   o.WaitCount(3)
                   ' Only kind and error number are compared: reading a missing file and reading
                   ' from a missing folder give different numbers, and deleting a missing file
                   ' gives the same number as the missing folder.
                   Assert.Equal({"rea 2", "del 3", "rea 3"}, o.Replies.Select(Function(s) s.Substring(0, 5)).ToArray)
                   ' A quote in the user data refuses the copy: CopyFile returns False, and the
                   ' reply is already fourth in the list without any wait.
                   Assert.False(o.Mpf.CopyFile(Path.Combine(sDir, "x"), sDir & "\*", "say ""hi"""))
                   Assert.Equal("cpy " & cMultipointFileX.eMpfErrors.MPFE_NoQuotasAllowedInUsrData & " " & sDir & "\* say ""hi""", o.Replies(3))
                   Assert.False(o.Mpf.CopyFile(Path.Combine(sDir, "x"), ""))
                   ' The reply is checked only up to the error number.
                   Assert.StartsWith("cpy " & cMultipointFileX.eMpfErrors.MPFE_SyntaxError, o.Replies(4))
               End Sub)
    End Sub

    <Fact>
    Public Sub InitShowsTheRegistrationMessageAndShutdownEndsQuietly()
        Ui.Run(Sub()
                   ' -1 stands for no message yet; the handler records the level of the last
                   ' message.
                   Dim eLevel As AccVbLib.AccVbLib.MSGLEVEL = -1
                   Dim h As AccVbLib.AccVbLib.evMsgEventHandler = Sub(sender As Object, ByRef e As AccVbLib.AccVbLib.MsgEventArgs) eLevel = e.eMsgLevel
                   AddHandler AccVbLib.AccVbLib.evMsg, h
                   Try
                       Assert.Contains("invalid", cMultipointFileX.MPF_Init("", False, 20UI))
                       Assert.Equal(AccVbLib.AccVbLib.MSGLEVEL.CRITICAL_ERROR, eLevel)
                       eLevel = -1
                       ' Shutdown after a failed init must raise no message, so eLevel stays -1.
                       cMultipointFileX.MPF_Shutdown()
                       Assert.Equal(-1, CInt(eLevel))
                   Finally
                       ' Removed in Finally so the shared event does not keep this handler for
                       ' later tests.
                       RemoveHandler AccVbLib.AccVbLib.evMsg, h
                   End Try
               End Sub)
    End Sub

#Disable Warning BC40000
    <Fact>
    Public Sub StoreLoadDeleteWithTheirReturnCodes()
        Ui.Run(Sub()
                   Dim sFile As String = Path.Combine(NewDir("MultipointSync"), "s.txt")
                   Dim o As New cMultipointFileSync
                   Assert.Equal(cMultipointFileSync.SMA_RETURNCODE.SMA_OK, o.Store(Text.Encoding.ASCII.GetBytes("stored"), sFile))
                   Dim sData As String = Nothing
                   Assert.Equal(cMultipointFileSync.SMA_RETURNCODE.SMA_OK, o.Load(sData, sFile))
                   Assert.Equal("stored", sData)
                   Assert.Equal(cMultipointFileSync.SMA_RETURNCODE.SMA_OK, o.Delete(sFile))
                   Assert.False(File.Exists(sFile))
                   ' An error at one location is not hidden by the successes before and after it.
                   Assert.Equal(cMultipointFileSync.SMA_RETURNCODE.SMA_NOACCESS, o.Store({1}, sFile & ".1|" & Path.Combine(sFile, "no", "x") & "|" & sFile & ".2"))
                   ' The failure does not stop the locations after it.
                   Assert.True(File.Exists(sFile & ".2"))
                   ' sFile itself was deleted above, so loading it fails.
                   Assert.Equal(cMultipointFileSync.SMA_RETURNCODE.SMA_FAILED, o.Load(sData, sFile))
               End Sub)
        ' In its own process the mpfsync branch stores before AccVb_AppIsRunning is ever called,
        ' so the printed code names the application as not running.
        Assert.Contains("SMA_APPNOTRUNNING", Program.RunSelf("mpfsync"))
    End Sub
#Enable Warning BC40000

End Class
