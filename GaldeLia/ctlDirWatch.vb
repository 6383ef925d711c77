' A user control that shows the total and free space of the drive holding one configured
' directory, lets the user set a warning threshold in gigabytes, and reports when free space falls
' under it or the path cannot be reached. Init runs once and sets the label, path and threshold.
' It subscribes to a 30-second timer, and both Init and every timer tick ask m_oMpfa for disk
' space. The answer arrives in m_oMpfa_MpfaDiskFreeSpace, which fills the text boxes and sets the
' alarm state. The text boxes are the shared state: the painting and mouse-drag code read them
' back, and threshold edits are passed to the owner through evValueChanged.
Imports AccVbLib

Friend Class ctlDirWatch
	Inherits AccVbLib.AccVbUserControl

    Friend Sub New()
        ' Required For Windows Form Designer support
        InitializeComponent()
        ' The helper is created here so that Init and the timer can call DiskFreeSpace. Its
        ' results come back only through the evMpfaDiskFreeSpace event handled below.
        m_oMpfa = New cMultipointFileX
    End Sub

    Private WithEvents m_oMpfa As cMultipointFileX

    ''' <summary>
    ''' Read only by tbPath_Click, to choose which hint about changing the path is shown.
    ''' </summary>
    Private m_dcm As DIR_CHANGE_MODE
    ''' <summary>
    ''' Sent back with evValueChanged so the owner can tell which instance of this control changed.
    ''' </summary>
    Private m_lIdx As Integer = 0
    Private m_sPathId As String = ""
    ''' <summary>
    ''' Set while Init writes the starting threshold, so that value is not reported as a user edit.
    ''' </summary>
    Private m_bDisableThresholdChanges As Boolean

    Private Sub Me_evDispose(ByVal bDisposing As Boolean) Handles Me.evDispose
        AccVbLib.cObjectMgr.DisposeObj(m_oMpfa)
    End Sub

    Friend Event evValueChanged(ByVal lIdx As Integer, ByVal sValue As String)

    Friend Sub Init(ByVal lIdx As Integer, ByVal sLabel As String, ByVal sPath As String, ByVal dcm As DIR_CHANGE_MODE, ByVal sThreshold As String, ByVal sPathId As String)
        ' A Static local in an instance method is kept per control instance, so each control
        ' accepts Init once. A second call logs an application error and changes nothing.
        Static bInit As Boolean = False

        If bInit = True Then
            AccVbLib.AccVbLib.AccVb_AppError(Me.GetType.Name, "Multiple call of Sub 'Init' is not allowed!")
            Exit Sub
        Else
            bInit = True
        End If

        Me.OnLoad(EventArgs.Empty)

        m_lIdx = lIdx
        Me.lab.Text = sLabel
        Me.tbPath.Text = sPath
        m_dcm = dcm
        m_bDisableThresholdChanges = True
        ' The threshold text is parsed and rounded to 3 decimals, so a value of 12.34567 shows as
        ' 12.346.
        Me.tbThreshold.Text = CStr(Math.Round(CDbl(AccVbLib.AccVbLib.AccVb_String2Single(sThreshold)), 3))
        m_sPathId = sPathId
        m_bDisableThresholdChanges = False

        AccVbLib.AccVbLib.TimerMgr.Subscribe(Me, frmTimerMgr.TIMER_TYPE.TMR_TYPE_30_SECS, frmTimerMgr.eTimerEventsDependingOnAppStatus.tmrEvDependingOnAppStatus_ProcessRunning)

        ' A non-zero length counts as True. Yellow marks a query still waiting for its answer, and
        ' the result handler later turns the boxes white or grey. With an empty path no query is
        ' made.
        If Len(Me.tbPath.Text) Then
            Me.tbCapacity.BackColor = System.Drawing.Color.Yellow
            Me.tbFreeMem.BackColor = System.Drawing.Color.Yellow
            m_oMpfa.DiskFreeSpace(Me.tbPath.Text, "")
        Else
            Me.tbCapacity.BackColor = System.Drawing.SystemColors.Control
            Me.tbFreeMem.BackColor = System.Drawing.SystemColors.Control
        End If

        Me.InstanceName = "DirWatch " & Me.tbPath.Text
        Me.Visible = True
    End Sub

    ''' <summary>
    ''' The label takes the given text. Each tooltip is looked up by its text number, with the
    ''' German text as fallback and %0 filled with the configuration file path.
    ''' </summary>
    Friend Sub LanguageHandler(ByVal sText As String)
        Me.lab.Text = sText
        Me.ToolTip1.SetToolTip(Me.tbPath, f_oMultiLang.GetText(65, "Dieses Verzeichnis können Sie bei Bedarf in der Datei '%0' ändern. Änderungen werden erst nach einem Neustart der Anwendung wirksam.", DynDir.PathCfgFilePath))
        Me.ToolTip1.SetToolTip(Me.tbCapacity, f_oMultiLang.GetText(66, "Gesamtspeicherkapazität des angegebenen Laufwerks in Gigabyte."))
        Me.ToolTip1.SetToolTip(Me.tbFreeMem, f_oMultiLang.GetText(67, "Noch verfügbarer Speicher auf dem angegeben Laufwerk in Gigabyte."))
        Me.ToolTip1.SetToolTip(Me.tbThreshold, f_oMultiLang.GetText(68, "Grenzwert in GByte, unterhalb dessen eine Warnmeldung erfolgen soll."))
    End Sub

    Private Sub Me_evTimer(ByVal eTimerType As frmTimerMgr.TIMER_TYPE, ByVal dblTimerValue As Double) Handles Me.evTimer
        ' The path is checked again on every tick, and the same yellow-pending and query steps as
        ' in Init follow.
        If Len(Me.tbPath.Text) = 0 Then
            Me.tbCapacity.BackColor = System.Drawing.SystemColors.Control
            Me.tbFreeMem.BackColor = System.Drawing.SystemColors.Control
            Exit Sub
        End If
        Me.tbCapacity.BackColor = System.Drawing.Color.Yellow
        Me.tbFreeMem.BackColor = System.Drawing.Color.Yellow
        m_oMpfa.DiskFreeSpace(Me.tbPath.Text, "")
    End Sub

    Private Sub m_oMpfa_MpfaDiskFreeSpace(ByVal sFreeBytesApp As String, ByVal sFreeBytesDisk As String, ByVal sTotalBytesDisk As String, ByVal sFilePath As String, ByVal lEno As Integer, ByVal sErrMsg As String, ByVal sUsrData As String) Handles m_oMpfa.evMpfaDiskFreeSpace
        ' Remembers the last reported state: 0 is normal, 1 is below threshold, 2 is unreachable.
        ' Messages are sent only when the state changes, so the 30-second polling does not repeat
        ' them. Because it starts at 0, the first normal result sends no message.
        Static lLastState As Integer = 0

        Select Case lEno

            ' Byte counts are divided by 1024 three times. For example, 1610612736 bytes gives 1.5
            ' GB.
            Case 0
                ' CalcDiskSpace is done in Byte but we want to show it in GBytes:

                If Len(sTotalBytesDisk) Then
                    ' Round to 3 decimals:
                    Me.tbCapacity.Text = CStr(Math.Round(CDec(sTotalBytesDisk) / 1024 / 1024 / 1024, 3))
                    Me.tbCapacity.BackColor = System.Drawing.Color.White
                Else
                    Me.tbCapacity.BackColor = System.Drawing.SystemColors.Control
                    Me.tbCapacity.Text = ""
                End If

                ' Free space is taken from the bytes available to the application, not from the
                ' disk-wide free count.
                If Len(sFreeBytesApp) Then
                    ' Round to 3 decimals:
                    Me.tbFreeMem.Text = CStr(Math.Round(CDec(sFreeBytesApp) / 1024 / 1024 / 1024, 3))
                    Me.tbFreeMem.BackColor = System.Drawing.Color.White
                Else
                    Me.tbFreeMem.BackColor = System.Drawing.SystemColors.Control
                    Me.tbFreeMem.Text = ""
                End If

                ' Both sides are parsed back from the displayed text, so the comparison uses the
                ' values rounded to 3 decimals. The red bar is set on every result, but the error
                ' message is sent only on entering state 1.
                If AccVb_String2Double(Me.tbFreeMem.Text) < AccVb_String2Double(Me.tbThreshold.Text) Then
                    Me.pb.BackColor = System.Drawing.Color.Red
                    If lLastState <> 1 Then
                        lLastState = 1
                        AccVb_Msg(Me, MSGLEVEL.MSGLEVEL_ERR, _
                            f_oMultiLang.GetText(3, "Dateipfadüberwachung, konfiguriert in der Datei '%0'", DynDir.PathCfgFilePath), _
                            f_oMultiLang.GetText(4, "Unter '%0'\nsind nur noch %1 GByte frei.", Me.tbPath.Text, Me.tbFreeMem.Text), _
                            f_oMultiLang.GetText(7, "Bitte räumen Sie den Datenträger auf, damit wieder genügend Kapazität verfügbar ist"), _
                            , , "DirWatch" & Me.tbPath.Text)
                    End If
                Else
                    Me.pb.BackColor = System.Drawing.Color.Yellow
                    ' The recovery message is sent only when coming back from state 1 or 2, and it
                    ' is given the automatic accept status.
                    If lLastState <> 0 Then
                        lLastState = 0
                        AccVb_Msg(Me, MSGLEVEL.MSGLEVEL_INFO, _
                            f_oMultiLang.GetText(3, "Dateipfadüberwachung, konfiguriert in der Datei '%0'", DynDir.PathCfgFilePath), _
                            f_oMultiLang.GetText(6, "Die gemeldete Störung bei dem Dateipfad '%0' besteht nicht mehr", Me.tbPath.Text), _
                            , , , "DirWatch" & Me.tbPath.Text, MSG_ACCEPTSTAT.ACCEPTSTAT_AUTO)
                    End If
                End If

                ' Hides an error box left over from an earlier failed query.
                Me.tbError.Visible = False

            Case Else

                ' Any non-zero error number lands here. The capacity and free texts keep their
                ' last values, so the bar still draws the old figures on a red background.
                Me.tbError.Text = CStr(lEno) & ": " & sErrMsg
                Me.tbError.Visible = True
                Me.tbError.BringToFront()
                Me.pb.BackColor = System.Drawing.Color.Red
                If lLastState <> 2 Then
                    lLastState = 2
                    AccVb_Msg(Me, MSGLEVEL.MSGLEVEL_ERR, _
                        f_oMultiLang.GetText(3, "Dateipfadüberwachung, konfiguriert in der Datei '%0'", DynDir.PathCfgFilePath), _
                        f_oMultiLang.GetText(8, "Der Dateipfad '%0'\n ist zur Zeit nicht erreichbar.", Me.tbPath.Text), _
                        f_oMultiLang.GetText(10, "Bitte benachrichtigen Sie ihren Systembetreuer, damit die Störung behoben wird"), _
                        , , "DirWatch" & Me.tbPath.Text)
                End If

        End Select

        ' Repaints the bar so it shows the new background and values.
        Me.pb.Invalidate()
    End Sub

    Private Sub tbThreshold_TextChanged(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles tbThreshold.TextChanged
        If m_bDisableThresholdChanges = False Then
            ' This fires on every keystroke and on every mouse-drag update of the threshold.
            RaiseEvent evValueChanged(m_lIdx, Me.tbThreshold.Text)
        End If
    End Sub

    Private Sub tbThreshold_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles tbThreshold.KeyPress
        Dim tmpKeyAscii As Char
        Dim sComboFilter As String

        ' Allowed keys are the digits, backspace and two control characters. A comma is allowed
        ' only while the text has none, so at most one decimal comma can be typed.
        sComboFilter = "0123456789" & Chr(System.Windows.Forms.Keys.Back) & Chr(System.Windows.Forms.Keys.Cancel) & Chr(22)
        If InStr(Me.tbThreshold.Text, ",") = 0 Then
            sComboFilter = sComboFilter & ","
        End If

        tmpKeyAscii = e.KeyChar
        ' The check changes the character in place. A result of Chr(0) is treated as rejected, and
        ' the key is swallowed.
        AccVbLib.AccVbLib.AccVb_CheckKeyboardInput(tmpKeyAscii, sComboFilter)
        e.KeyChar = tmpKeyAscii
        If e.KeyChar = Chr(0) Then
            e.Handled = True
        End If
    End Sub

    Private Sub tbThreshold_KeyUp(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles tbThreshold.KeyUp
        ' Repaints so the threshold marker follows the typed value.
        Me.pb.Invalidate()
    End Sub

    Private Sub tbPath_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles tbPath.Click
        Dim sTitle As String
        Dim sText As String

        sTitle = f_oMultiLang.GetText(9, "Hinweise zur Konfiguration des Dateipfades %0", Me.tbPath.Text)
        sText = f_oMultiLang.GetText(14, "Wenn Sie den hier angezeigten Pfad verstellen wollen, dann tragen Sie den neuen Pfad bitte in der Datei '%0' hinter '%1=' ein und starten Sie diese Anwendung erneut.", DynDir.PathCfgFilePath, m_sPathId)

        ' Nothing is shown in silent mode. Only DCM_LOCAL and DCM_FREE explain editing the
        ' configuration file under the key m_sPathId.
        If AccVbLib.AccVbLib.AccVb_SilentMode = False Then
            Select Case m_dcm
                Case DIR_CHANGE_MODE.DCM_SYSTEM
                    MsgBox(f_oMultiLang.GetText(11, "Hinweis:\r\rDiesen Pfad können Sie nur über die Windows-Installation verändern."), , sTitle)
                Case DIR_CHANGE_MODE.DCM_SETUP
                    MsgBox(f_oMultiLang.GetText(12, "Hinweis:\r\rDiesen Pfad können Sie nur über die Installation dieser Anwendung verändern."), , sTitle)
                Case DIR_CHANGE_MODE.DCM_LOCAL
                    MsgBox(sText & vbCr & vbCr & f_oMultiLang.GetText(13, "Dieser Pfad muss auf jeden Fall auf ein lokales Laufwerk dieses PCs zeigen!"), , sTitle)
                Case DIR_CHANGE_MODE.DCM_FREE
                    MsgBox(sText, , sTitle)
            End Select
        End If
    End Sub


    Private Sub pb_MouseDown(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles pb.MouseDown
        ' A press alone moves the threshold at once, using the same calculation as a drag.
        Me.pb_MouseMove(Me.pb, eventArgs)
    End Sub

    Private Sub pb_MouseMove(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles pb.MouseMove
        'Slide the "threshold" flag to the x position of the mouse in percent of the disk capacity:
        Dim fCapacity As Double
        Dim sThreshold As String


        If eventArgs.Button = Windows.Forms.MouseButtons.Left Then

            fCapacity = AccVb_String2Double(Me.tbCapacity.Text)
            ' The left edge stands for full capacity and the right edge for zero, matching the
            ' bar, which draws used space from the left. For a width of 200, X of 50 and capacity
            ' of 500, the fraction is 0.75, giving 375.
            sThreshold = CStr(AccVb_Range(1 - eventArgs.X / Me.pb.ClientRectangle.Width, 0, 1) * fCapacity)
            AccVb_RoundToXDecimalPlaces(sThreshold, 3)
            ' Setting the text raises TextChanged, which passes the new threshold to the owner
            ' through evValueChanged.
            Me.tbThreshold.Text = sThreshold
            Me.pb.Invalidate()

        End If
    End Sub

    Private Sub pb_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pb.Paint
        Dim fCapacity As Double
        Dim fFree As Double
        Dim fThreshold As Double
        Dim fPos As Double
        Dim lIdx As Integer


        Try

            ' The background colour carries the state: yellow is normal and red is an alarm or
            ' error.
            e.Graphics.Clear(Me.pb.BackColor)

            fCapacity = AccVb_String2Double(Me.tbCapacity.Text)
            fFree = AccVb_String2Double(Me.tbFreeMem.Text)
            fThreshold = AccVb_String2Double(Me.tbThreshold.Text)
            ' A capacity of zero or less, for example from an empty box, skips all drawing and
            ' avoids dividing by zero.
            If fCapacity > 0 Then

                ' This is the x position where free space starts, and lime fills from there to the
                ' right. With capacity 500, free 100 and width 200, the position is 160.
                fPos = (fCapacity - fFree) / fCapacity * Me.pb.ClientRectangle.Width
                If fPos >= 0 And fPos <= Me.pb.ClientRectangle.Width Then
                    e.Graphics.FillRectangle(Brushes.Lime, CSng(fPos), 0, Me.pb.ClientRectangle.Width, Me.pb.ClientRectangle.Height)
                End If

                ' The marker is a small downward triangle. Row y runs from fPos-(5-y) to
                ' fPos+(5-y)+1, so row 0 is 11 pixels wide and row 5 is 1 pixel wide.
                fPos = (fCapacity - fThreshold) / fCapacity * Me.pb.ClientRectangle.Width
                If fPos >= 0 And fPos <= Me.pb.ClientRectangle.Width Then
                    For lIdx = 0 To 5
                        e.Graphics.DrawLine(Pens.Blue, CSng(fPos - (5 - lIdx)), lIdx, CSng(fPos + (5 - lIdx) + 1), lIdx)
                    Next lIdx
                End If

            End If

        Catch ex As Exception
            ' Paint errors are logged instead of thrown, so one bad value does not break the
            ' control's drawing.
            AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "Exception in ctlDirWatch.pb_Paint(): " & ex.ToString, cLogMgr.eLogMsgType.Errors)

        End Try

    End Sub
End Class
