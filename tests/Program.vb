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
