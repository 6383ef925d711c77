''' <summary>
''' GaldeLia's jobs, called as a program using the library calls them.
''' </summary>
Public Class GaldeLiaTests

    <Fact>
    Public Sub WatcherIsMadeForAnExistingOrNewFolderElseTheErrorComes()
        Ui.Run(Sub()
                   Dim sDir As String = NewDir("Watcher")
                   Dim sNew As String = Path.Combine(sDir, "made", "on the way")
                   Dim dicReady As New Dictionary(Of String, Object)
                   ' An existing folder, a nested folder that is not there yet, and an empty path.
                   For Each sPath As String In {sDir, sNew, ""}
                       Dim o As New cCreateFileWatcherAsync(sPath, "*.txt", NotifyFilters.FileName)
                       ' Each result is stored under its path: the watcher when one came,
                       ' otherwise the error text. For Each gives each handler its own sPath.
                       AddHandler o.evReady, Sub(sender, oFsw, sErr) dicReady(sPath) = If(CObj(oFsw), sErr)
                   Next
                   ' The watchers are made in the background, so the test waits until all three
                   ' have reported.
                   Assert.True(WaitFor(Function() dicReady.Count = 3))
                   Assert.Contains("No valid path", CStr(dicReady("")))
                   ' The missing nested folder is created on the way.
                   Assert.True(Directory.Exists(sNew))
                   Dim fsw As FileSystemWatcher = DirectCast(dicReady(sNew), FileSystemWatcher)
                   Dim sCreated As String = Nothing
                   AddHandler fsw.Created, Sub(sender, e) sCreated = e.Name
                   File.WriteAllText(Path.Combine(sNew, "a.txt"), "x")
                   ' A file written into the new folder must raise the watcher's Created event
                   ' with its name.
                   Assert.True(WaitFor(Function() sCreated = "a.txt"))
                   Assert.IsType(Of FileSystemWatcher)(dicReady(sDir))
               End Sub)
    End Sub

    <Fact>
    Public Sub EmptyFilterGivesItsError()
        Ui.Run(Sub()
                   Dim sErr As String = Nothing
                   Dim o As New cCreateFileWatcherAsync(NewDir("WatcherFilter"), "", NotifyFilters.FileName)
                   AddHandler o.evReady, Sub(sender, fsw, s) sErr = s
                   Assert.True(WaitFor(Function() sErr IsNot Nothing))
                   ' An empty filter reports an error instead of a watcher.
                   Assert.Contains("No valid filter", sErr)
               End Sub)
    End Sub

    <Fact>
    Public Sub SetPathCreatesTheConfigurationAndFoldersAndAnotherRunReadsThemBack()
        Ui.Run(Sub()
                   DynDirHost.Register()
                   Dim sCfg As String = File.ReadAllText(DynDirHost.CfgFile)
                   ' Registering writes the configuration file with its header and one line per
                   ' name with its default paths, roots joined by "|".
                   Assert.StartsWith("This file defines the directory pathes", sCfg)
                   Assert.Contains(vbCrLf & "g7one=dyn\one", sCfg)
                   Assert.Contains(vbCrLf & "g7two=dyn\a|dyn\b", sCfg)
                   Dim sOne As String = DynDir.GetDirPath(0)
                   Assert.True(Directory.Exists(sOne))
                   ' Returned paths end with a backslash, and the folder exists.
                   Assert.EndsWith("one\", sOne)
                   ' The second name has two roots, so GetMulPath adds the suffix to each and
                   ' joins them by "|".
                   Assert.Equal(2, Split(DynDir.GetMulPath(1, "x\"), "|").Length)
                   Assert.Equal(DynDir.GetDirPath(1) & "x\", DynDir.GetMulPath(1, "x\").Split("|"c)(0))
                   ' SetMultiFileAccess returns the configuration text, now starting with the
                   ' access line. With access 1 only the first root is returned.
                   Assert.StartsWith("MultiFileAccess=1" & vbCrLf & "g7one=", DynDir.SetMultiFileAccess(1))
                   Assert.Equal(DynDir.GetDirPath(1) & "x\", DynDir.GetMulPath(1, "x\"))
                   ' Access 2 is restored for the tests that follow.
                   DynDir.SetMultiFileAccess(2)
                   ' A second run of the program takes the entries from the file, not its defaults:
                   ' the line for this machine and user, with a description, on the program's drive.
                   Dim sChanged As String = NewDir("DynDir")
                   ' One line is for another machine and user, and one is for this one with a
                   ' description after the colon; the second run is expected to use the latter.
                   File.WriteAllText(DynDirHost.CfgFile, sCfg.Replace("g7one=dyn\one", "[elsewhere.nobody]g7one=dyn\other" & vbCrLf &
                                     "[" & Environment.MachineName & "." & Environment.UserName & "]g7one:First path=:\" & sChanged.Substring(1)))
                   ' A second run in its own process reads the file anew; its output must contain
                   ' the changed folder.
                   Dim sOut As String = Program.RunSelf("dyndir")
                   ' The original configuration is written back before the assert, so a failure
                   ' does not leave it changed.
                   File.WriteAllText(DynDirHost.CfgFile, sCfg)
                   Assert.Contains(sChanged & "\", sOut)
               End Sub)
    End Sub

    <Fact>
    Public Sub LanguageFileTextsWithValuesElseTheDefaults()
        Ui.Run(Sub()
                   Dim sLangFile As String = AccVbLib.AccVbLib.AccVb_BasePathLanguageFiles & "GaldeLia.xx-XX.lang"
                   ' The entry uses %0 and %1 for values, and "\n" becomes a line feed, as the
                   ' pattern below expects.
                   File.WriteAllText(sLangFile, "Version=2.0.5.6" & vbCrLf & "54=Fehlernummer %0 (%1)\n!" & vbCrLf)
                   Dim sMsg As String = ""
                   Dim h As AccVbLib.AccVbLib.evMsgEventHandler = Sub(sender As Object, ByRef e As AccVbLib.AccVbLib.MsgEventArgs) sMsg = e.sMsg
                   AddHandler AccVbLib.AccVbLib.evMsg, h
                   Try
                       AccVbLib.AccVbLib.AccVb_LanguageSpecifier = "xx-XX"
                       ' A folder where the file should be cannot be read: its error is a message.
                       Dim sDir As String = NewDir("Language")
                       ' A folder passed where the file should be cannot be read, so the error
                       ' arrives as a message in the chosen language.
                       Dim o As New cSharedParamFile(sDir)
                       Assert.True(WaitFor(Function() sMsg.StartsWith("Fehlernummer ")))
                       Assert.Matches("^Fehlernummer \d+ \(.+\)" & vbLf & "!$", sMsg)
                       o.Dispose()
                       AccVbLib.AccVbLib.AccVb_LanguageSpecifier = "de-DE"
                       sMsg = ""
                       o = New cSharedParamFile(sDir)
                       ' With the default language the message starts with its own text, not with
                       ' the file's.
                       Assert.True(WaitFor(Function() sMsg.StartsWith("Fehler ")))
                       o.Dispose()
                   Finally
                       ' The handler and the language file are global, so they are removed even
                       ' when an assert fails.
                       RemoveHandler AccVbLib.AccVbLib.evMsg, h
                       File.Delete(sLangFile)
                   End Try
               End Sub)
    End Sub

End Class

''' <summary>
''' The DynDir paths the tests register once below the program: g7one, g7two (two roots), g8gone.
''' </summary>
Public Module DynDirHost
    ''' <summary>
    ''' Keeps Register to one run per test process, since every test that needs the paths calls it.
    ''' </summary>
    Private m_bRegistered As Boolean = False

    Public ReadOnly Property CfgFile As String
        Get
            ' The configuration file lies beside the running program.
            Return Path.Combine(My.Application.Info.DirectoryPath, "DirStruct.txt")
        End Get
    End Property

    Public Sub Register()
        If m_bRegistered Then Exit Sub
        m_bRegistered = True
        ' Deleting the file first makes SetPath write the defaults anew, as the configuration test
        ' expects.
        File.Delete(CfgFile)
        ' Three paths with different change modes: the first has a description, and the second has
        ' two roots.
        DynDir.SetPath(0, "g7one", "dyn\one", "First path", DIR_CHANGE_MODE.DCM_FREE)
        DynDir.SetPath(1, "g7two", "dyn\a|dyn\b", "", DIR_CHANGE_MODE.DCM_LOCAL)
        DynDir.SetPath(2, "g8gone", "dyn\gone", "Goes away", DIR_CHANGE_MODE.DCM_SYSTEM)
        ' Access 2 is the setting the tests expect by default.
        DynDir.SetMultiFileAccess(2)
    End Sub
End Module
