Imports AccVbLib.AccVbLib


Partial Public Class frmActiveFileMgr

    Public Sub New()
        InitializeComponent()

        ' Da nicht mehr alle Forms abgeräumt werden, muss man als Minimalmass unbedingt
        ' ( AccVb_TerminateOk() ) rechtzeitig aufrufen, ansonsten geschieht Forced Exit!
        AddHandler AccVbLib.evPrepareTerminate, AddressOf PrepareTerminateHandler

    End Sub

    ''' <summary>
    ''' Zero while the program runs normally. Once shutdown begins, this holds the moment, in local
    ''' ticks, after which the form is shown if writes are still pending.
    ''' </summary>
    Private m_i64TcDisplayFrm As Long = 0

    Private Sub frmActiveFileMgr_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Me.Text = " " & AccVb_AppFamily & " " & AccVb_AppComponent & " - ActiveFileManager"
    End Sub


    Friend Sub Subscribe(oActiveFile As cActiveFile)
        lb.Items.Add(oActiveFile)
    End Sub


    Private Sub PrepareTerminateHandler(looTerminators As List(Of Object), sCause As String)

        ' Registering here means AccVb_TerminateOk(Me) must be called later. Timer1_Tick does
        ' this once the list is empty.
        looTerminators.Add(Me)

        m_i64TcDisplayFrm = Now.Ticks + AccVb_String2Int64(AccVb_CmdLineArgs.GetValue("DisplayFileMgrSec", "30")) * TimeSpan.TicksPerSecond

        ' Polls every 100 ms during shutdown. The countdown below relies on this interval.
        Timer1.Interval = 100

        lb.BackColor = Color.Yellow
        labStatus.BackColor = Color.Yellow
        labStatus.Text = "Dateien werden gespeichert - bitte warten..."
        labStatus.Visible = True

    End Sub

    Private Sub Timer1_Tick(sender As Object, e As System.EventArgs) Handles Timer1.Tick

        ' Static keeps the countdown across ticks. 20 ticks of 100 ms is about 2 s while visible.
        ' A value of 1 ends on the next tick.
        Static s_iCountDown As Integer = 0

        If s_iCountDown > 0 Then

            s_iCountDown -= 1
            If s_iCountDown = 0 Then

                AccVb_TerminateOk(Me)

            End If

        End If

        lb.BeginUpdate()

        ' Runs backwards so that RemoveAt(I) does not shift entries still to be visited.
        For I As Integer = lb.Items.Count - 1 To 0 Step -1

            ' Subscribe only adds cActiveFile objects, so this cast holds.
            Dim oActiveFile As cActiveFile = CType(lb.Items.Item(I), cActiveFile)

            If oActiveFile.DisposePending Then

                If oActiveFile.AreAllWritesComplete(Nothing) Then

                    ' Timer und FileSystemWatcher handsam entsorgen.
                    oActiveFile.Dispose()

                End If

            ElseIf m_i64TcDisplayFrm Then

                ' Dispose-Request wird vor dem Exit vorgemerkt.
                oActiveFile.MarkForDispose()

            End If

            If oActiveFile.IsDisposed() Then

                ' Auch aus der ListBox-Liste entfernen.
                lb.Items.RemoveAt(I)

            ElseIf AccVb_AppStatus = APPSTATUS.RUNNING Then

                oActiveFile.TriggerTimer()

            End If

        Next

        lb.EndUpdate()

        If m_i64TcDisplayFrm Then

            If Not Me.Visible Then

                If Now.Ticks >= m_i64TcDisplayFrm Then

                    AccVb_ShowAtMousePos(Me, -20, -80)

                    ' Showing-trick: Sichtbarkeitsbedürfnis der frmActiveFileMgr bis
                    ' endgültig abtun (nach  ShowAtMousePos)
                    Me.TopMost = True

                End If

            End If

            ' Runs only once, because the deadline is reset to zero just below.
            If lb.Items.Count = 0 Then

                m_i64TcDisplayFrm = 0

                lb.BackColor = Color.Lime
                labStatus.BackColor = Color.Lime
                labStatus.Text = "Dateien wurden gespeichert!"

                ' Noch 2 sec. lang zeigen ...
                s_iCountDown = If(Me.Visible, 20, 1)

            End If

        End If

    End Sub

    Private Sub frmActiveFileMgr_Activated(sender As Object, e As System.EventArgs) Handles Me.Activated

        ' Bei Aktivierung ein Repaint, falls sich etwaige Änderungen nicht korrekt in der ListBox abbilden
        For I As Integer = 0 To lb.Items.Count - 1
            ' Reassigning an item makes the ListBox read its ToString again.
            lb.Items.Item(I) = lb.Items.Item(I)
        Next

    End Sub

End Class
