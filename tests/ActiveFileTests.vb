''' <summary>
''' Active files and shared parameter files, with the message loop running.
''' </summary>
Public Class ActiveFileTests

    ''' <summary>
    ''' Checks that one object over two "|"-joined files writes both files. It also checks that an
    ''' outside change to either file reaches the content and the other file, that evFileChanged
    ''' fires, and that a deleted file is written again.
    ''' </summary>
    <Fact>
    Public Sub ContentIsKeptInSeveralFilesAndFollowsOutsideChanges()
        Ui.Run(Sub()
                   Dim sDir As String = NewDir("ActiveFile")
                   Dim sA As String = Path.Combine(sDir, "a.txt"), sB As String = Path.Combine(sDir, "copy", "b.txt")
                   Dim o As New cActiveFileString(sA & "|" & sB, bSyncFiles:=True)
                   Dim iChanged As Integer = 0
                   AddHandler o.evFileChanged, Sub(sender) iChanged += 1
                   ' The content is set only after IsFileContentValid turns True; Assert.True on
                   ' WaitFor's result fails the test if the condition is not met.
                   Assert.True(WaitFor(Function() o.IsFileContentValid))
                   o.FileContent = "one"
                   Assert.True(WaitFor(Function() File.Exists(sA) AndAlso File.ReadAllText(sA) = "one" AndAlso File.Exists(sB) AndAlso File.ReadAllText(sB) = "one"))
                   ' The condition is never true and the result is ignored, so this call only lets
                   ' time pass between the object's own write of "one" and the outside write
                   ' below.
                   WaitFor(Function() False, 2)
                   ' b.txt is changed from outside; with bSyncFiles the new text must reach both
                   ' FileContent and a.txt.
                   File.WriteAllText(sB, "two")
                   Assert.True(WaitFor(Function() o.FileContent = "two" AndAlso File.ReadAllText(sA) = "two"))
                   Assert.True(iChanged > 0)
                   ' Deleting a.txt from outside must lead to it being written again with the
                   ' current content "two".
                   File.Delete(sA)
                   Assert.True(WaitFor(Function() File.Exists(sA) AndAlso File.ReadAllText(sA) = "two"))
                   ' Controls.Find with True also searches nested controls for the Name "lb";
                   ' indexing with (0) throws when none is found, which also fails the test.
                   Assert.Contains(o, DirectCast(ActiveFileMgr.Controls.Find("lb", True)(0), ListBox).Items.Cast(Of Object))
                   ' The text form starts with "  v   " followed by the same "|"-joined path list
                   ' given to the constructor.
                   Assert.StartsWith("  v   " & sA & "|" & sB, o.ToString)
                   o.MarkForDispose()
               End Sub)
    End Sub

    <Fact>
    Public Sub TemplateResetDeleteAndEmptyContent()
        Ui.Run(Sub()
                   Dim sDir As String = NewDir("Template")
                   Dim sTemplate As String = Path.Combine(sDir, "template.txt")
                   File.WriteAllText(sTemplate, "from template")
                   Dim sFile As String = Path.Combine(sDir, "f.txt")
                   ' f.txt does not exist yet, so the content is expected to come from the
                   ' template file given as the second argument, and f.txt to be created with it.
                   Dim o As New cActiveFileString(sFile, sTemplate)
                   Assert.True(WaitFor(Function() o.FileContent = "from template" AndAlso File.Exists(sFile)))
                   o.FileContent = "changed"
                   Assert.True(WaitFor(Function() File.ReadAllText(sFile) = "changed"))
                   ' Content set back before the next write replaces the content set first.
                   o.FileContent = "superseded" : o.FileContent = "changed"
                   WaitFor(Function() False, 1)
                   Assert.Equal("changed", File.ReadAllText(sFile))
                   ' ResetToTemplate must return True and bring both the content and the file back
                   ' to the template text, replacing "changed".
                   Assert.True(o.ResetToTemplate())
                   Assert.True(WaitFor(Function() o.FileContent = "from template" AndAlso File.ReadAllText(sFile) = "from template"))
                   o.MarkForDispose()
                   Dim sPlain As String = Path.Combine(sDir, "plain.txt")
                   File.WriteAllText(sPlain, "x")
                   Dim oPlain As New cActiveFileString(sPlain)
                   Assert.True(WaitFor(Function() oPlain.FileContent = "x"))
                   ' The deletion is awaited rather than checked at once, as for the writes above.
                   oPlain.DeleteFile()
                   Assert.True(WaitFor(Function() Not File.Exists(sPlain)))
                   oPlain.MarkForDispose()
                   Dim sEmpty As String = Path.Combine(sDir, "empty.txt")
                   File.WriteAllText(sEmpty, "y")
                   ' With bDeleteEmptyFiles, setting empty content removes the file instead of
                   ' leaving it with no bytes.
                   Dim oEmpty As New cActiveFileString(sEmpty, bDeleteEmptyFiles:=True)
                   Assert.True(WaitFor(Function() oEmpty.FileContent = "y"))
                   oEmpty.FileContent = ""
                   Assert.True(WaitFor(Function() Not File.Exists(sEmpty)))
                   oEmpty.MarkForDispose()
               End Sub)
    End Sub

    <Fact>
    Public Sub EncryptedFilesHoldNoPlainTextAndReadBackWithTheKey()
        Ui.Run(Sub()
                   Dim sFile As String = Path.Combine(NewDir("Encrypted"), "secret.txt")
                   ' The named sKey turns on encryption for a file that does not exist yet.
                   Dim o As New cActiveFileString(sFile, sKey:="the key")
                   Assert.True(WaitFor(Function() o.IsFileContentValid))
                   o.FileContent = "very secret text"
                   ' "very secret text" is 16 characters, so more than 16 bytes means the stored
                   ' file is longer than the plain text in a one-byte encoding.
                   Assert.True(WaitFor(Function() File.Exists(sFile) AndAlso File.ReadAllBytes(sFile).Length > 16))
                   ' The bytes are decoded with the system's default encoding and must not contain
                   ' the word "secret".
                   Assert.DoesNotContain("secret", Text.Encoding.Default.GetString(File.ReadAllBytes(sFile)))
                   Assert.True(o.IsEncrypted)
                   ' Content set just before a new key is kept and written with that key.
                   Dim abyOld() As Byte = File.ReadAllBytes(sFile)
                   o.FileContent = "newer text"
                   o.SetEncryption("other key")
                   ' The content read straight after SetEncryption must be the text set just
                   ' before it, with no wait for a write.
                   Assert.Equal("newer text", o.FileContent)
                   ' The file is compared with the bytes taken before "newer text" was set, so any
                   ' later write changes the result.
                   Assert.True(WaitFor(Function() Not File.ReadAllBytes(sFile).SequenceEqual(abyOld)))
                   o.MarkForDispose()
                   ' A second object opened with "other key" must read "newer text", which shows
                   ' that the last write used the new key.
                   Dim oAgain As New cActiveFileString(sFile, sKey:="other key")
                   Assert.True(WaitFor(Function() oAgain.FileContent = "newer text"))
                   oAgain.MarkForDispose()
               End Sub)
    End Sub

    <Fact>
    Public Sub PendingWritesAreSavedBeforeTheProgramEnds()
        ' This is the only test here not run inside Ui.Run. Program.RunSelf gets the mode
        ' "activefile", the path and the text. Its output must contain "file manager shown", and
        ' the file must hold exactly the text once the call returns.
        Dim sFile As String = Path.Combine(NewDir("ProgramEnd"), "last.txt")
        Dim sOut As String = Program.RunSelf("activefile", sFile, "last words")
        Assert.Contains("file manager shown", sOut)
        Assert.Equal("last words", File.ReadAllText(sFile))
    End Sub

    <Fact>
    Public Sub TwoInstancesShareTheirParametersThroughOneFile()
        Ui.Run(Sub()
                   Dim sFile As String = Path.Combine(NewDir("SharedParams"), "params.txt")
                   ' Two objects share one file, and handlers are attached to o2 only, so changes
                   ' made through o1 must reach o2 by way of the file.
                   Dim o1 As New cSharedParamFile(sFile), o2 As New cSharedParamFile(sFile)
                   Dim lsChanged As New List(Of String)
                   Dim iParamsChanged As Integer = 0
                   AddHandler o2.evParamChanged, Sub(sender, sName, sValue) lsChanged.Add(sName & "=" & sValue)
                   AddHandler o2.evParamsChanged, Sub(sender) iParamsChanged += 1
                   Assert.True(WaitFor(Function() o1.DataValid AndAlso o2.DataValid))
                   o1.ChangeParam("a", "1")
                   o1.ChangeParam("b", "2")
                   Assert.True(WaitFor(Function() o2.GetValue("b") = "2"))
                   ' The whole file must match: "a=1", then "b=2", then a "lastupdate=" line of
                   ' exactly 17 digits, joined by CRLF, with nothing before or after.
                   Assert.Matches("^a=1\r\nb=2\r\nlastupdate=\d{17}$", File.ReadAllText(sFile))
                   ' The handler above adds each entry to lsChanged as name & "=" & value.
                   Assert.Contains("a=1", lsChanged)
                   Assert.True(iParamsChanged > 0)
                   Assert.True(o2.ExistValue("a"))
                   Assert.Contains("b=2", o2.Params)
                   o1.MarkForDispose() : o2.MarkForDispose()
               End Sub)
    End Sub

    <Fact>
    Public Sub ChangesBeforeTheFirstReadAndAtDisposeAreSaved()
        Ui.Run(Sub()
                   Dim sFile As String = Path.Combine(NewDir("SharedParamsAtDispose"), "params.txt")
                   ' Before the object is made, the file already holds "old=0" and no lastupdate
                   ' line.
                   File.WriteAllText(sFile, "old=0")
                   Dim o As New cSharedParamFile(sFile)
                   ' ChangeParam is called right after construction, before any wait on DataValid,
                   ' and must still return True.
                   Assert.True(o.ChangeParam("early", "1"))
                   Assert.True(WaitFor(Function() File.ReadAllText(sFile).Contains("early=1")))
                   ' "old=0" must remain first, so the early change was added to the file's
                   ' content rather than replacing it.
                   Assert.StartsWith("old=0", File.ReadAllText(sFile))
                   ' A change made just before MarkForDispose must still be written.
                   o.ChangeParam("late", "2")
                   o.MarkForDispose()
                   Assert.True(WaitFor(Function() File.ReadAllText(sFile).Contains("late=2")))
                   ' This is checked once "late=2" is in the file: by then o must no longer be
                   ' listed among the pending objects.
                   Assert.DoesNotContain(CObj(o), PendingObjects.GetObjects)
               End Sub)
    End Sub

End Class
