Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the tests on one UI thread with a message loop, as the programs run their code: the
''' libraries' forms, timers and replies belong to that thread.
''' </summary>
Public Module Ui
    Private ReadOnly m_oHost As Form = StartHost()

    Private Function StartHost() As Form
        Dim frm As Form = Nothing
        Dim evReady As New ManualResetEvent(False)
        Dim th As New Thread(Sub()
                                 frm = New Form
                                 Dim h = frm.Handle
                                 evReady.Set()
                                 ' An exception in the loop is printed instead of going to Mono's error dialog,
                                 ' which hung the run when the runner's end aborted this thread while it painted.
                                 AddHandler Application.ThreadException, Sub(sender, e) If TypeOf e.Exception IsNot ThreadAbortException Then Console.WriteLine(e.Exception)
                                 Application.Run()
                             End Sub) With {.IsBackground = True}
        th.SetApartmentState(ApartmentState.STA)
        th.Start()
        evReady.WaitOne()
        Return frm
    End Function

    ''' <summary>
    ''' Runs the test body on the UI thread, the application running and messages unseen.
    ''' </summary>
    Public Sub Run(ByVal a As Action)
        Dim exFailure As Exception = Nothing
        m_oHost.Invoke(Sub()
                           Try
                               AccVbLib.AccVbLib.AccVb_SilentMode = True
                               AccVbLib.AccVbLib.AccVb_AppIsRunning()
                               a()
                           Catch ex As Exception
                               exFailure = ex
                           End Try
                       End Sub)
        If exFailure IsNot Nothing Then Throw New Exception(exFailure.ToString, exFailure)
    End Sub

    ''' <summary>
    ''' Keeps the message loop running until the condition holds or the seconds have passed.
    ''' </summary>
    Public Function WaitFor(ByVal fCondition As Func(Of Boolean), Optional ByVal iSeconds As Integer = 10) As Boolean
        Dim dtLimit As Date = Now.AddSeconds(iSeconds)
        Do
            If fCondition() Then Return True
            Application.DoEvents()
            Thread.Sleep(10)
        Loop While Now < dtLimit
        Return fCondition()
    End Function

    ''' <summary>
    ''' A new empty folder for one test.
    ''' </summary>
    Public Function NewDir(ByVal sName As String) As String
        Dim sDir As String = Path.Combine(Path.GetTempPath, "FileMoverTests", sName & "_" & Guid.NewGuid.ToString("N").Substring(0, 8))
        Directory.CreateDirectory(sDir)
        Return sDir
    End Function

    ''' <summary>
    ''' Raises a control's event as the user's mouse or keyboard does, through its protected OnX
    ''' method (buttons that take no focus ignore PerformClick).
    ''' </summary>
    Public Sub Raise(ByVal oControl As Control, ByVal sMethod As String, ByVal e As EventArgs)
        oControl.GetType.GetMethod(sMethod, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oControl, {e})
    End Sub

    ''' <summary>
    ''' The title of the last message box that AnswerMsgBox answered.
    ''' </summary>
    Public LastMsgBoxTitle As String

    ''' <summary>
    ''' Answers the next message box with the button as a user does.
    ''' </summary>
    Public Sub AnswerMsgBox(ByVal sButton As String)
        Dim tmr As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler tmr.Tick, Sub()
                                 For Each frm As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToArray
                                     For Each cb As Button In frm.Controls.OfType(Of Button)
                                         If cb.Text.Replace("&", "") = sButton Then tmr.Stop() : LastMsgBoxTitle = frm.Text : cb.PerformClick() : Exit Sub
                                     Next
                                 Next
                             End Sub
        tmr.Start()
    End Sub
End Module
