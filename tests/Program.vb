''' <summary>
''' Tests start this assembly as a second program (RunSelf) for what needs its own process: a second
''' run of DynDir, and the end of a program.
''' </summary>
Public Module Program
    Public Sub Main(ByVal asArgs() As String)
        AccVbLib.AccVbLib.AccVb_SilentMode = True
        AccVbLib.AccVbLib.AccVb_Init("Tests", "Tests", "de-DE", False, ",", Nothing)
#Disable Warning BC40000
        If asArgs(0) = "mpfsync" Then Console.WriteLine(New cMultipointFileSync().Store({1}, "x.txt").ToString) : Exit Sub
#Enable Warning BC40000
        AccVbLib.AccVbLib.AccVb_AppIsRunning()
        Select Case asArgs(0)
            Case "filemover-yes"
                ' FileMover on three new folders is closed and the question answered Yes; its log
                ' entries are printed when the program has ended.
                For Each sDir As String In {"src", "dst", "status"}
                    Directory.CreateDirectory(Path.Combine(asArgs(1), sDir))
                Next
                AccVbLib.AccVbLib.AccVb_CmdLineArgs = New cCmdLineArgs({"FileMover.exe", Path.Combine(asArgs(1), "src"), Path.Combine(asArgs(1), "dst"), Path.Combine(asArgs(1), "status")})
                AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() Console.Write(File.ReadAllText(LogMgr.LogFilePathName))
                Dim frm As New FileMover.frmMain
                Dim tmr As New Timer With {.Interval = 1000, .Enabled = True}
                AddHandler tmr.Tick, Sub()
                                         tmr.Stop()
                                         AnswerMsgBox("Yes")
                                         frm.Close()
                                     End Sub
                Application.Run(frm)
            Case "activefile"
                ' The file's content is set and the program ends at once: the active file manager
                ' shows itself and lets the program end when the write is on disk.
                AccVbLib.AccVbLib.AccVb_CmdLineArgs = New cCmdLineArgs({"Tests.exe", "DisplayFileMgrSec=0"})
                AddHandler AccVbLib.AccVbLib.evTerminate, Sub(sCause) If ActiveFileMgr.Visible Then Console.WriteLine("file manager shown")
                Dim o As New cActiveFileString(asArgs(1))
                o.FileContent = asArgs(2)
                AccVb_Terminate("test end")
            Case "dyndir"
                DynDir.SetPath(0, "g7one", "dyn\one", "First path", DIR_CHANGE_MODE.DCM_FREE)
                Console.WriteLine(DynDir.GetDirPath(0))
        End Select
    End Sub

    ''' <summary>
    ''' Runs this assembly with the arguments and gives what it printed.
    ''' </summary>
    Public Function RunSelf(ByVal ParamArray asArgs() As String) As String
        Dim psi As New ProcessStartInfo("mono", """" & GetType(Program).Assembly.Location & """ " &
                                        String.Join(" ", asArgs.Select(Function(s) """" & s & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(psi)
            Dim sOut As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit(60000)
            Return sOut
        End Using
    End Function
End Module
