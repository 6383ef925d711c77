' Stand-in for the maker's base library AccVbLib: the timer manager. One base timer ticks about 64
' times a second on the UI thread and raises each subscriber's evTimer at its type's interval.
Namespace AccVbLib

    Public Class frmTimerMgr
        Inherits Form

        Public Enum TIMER_TYPE
            AccVbLibFast = 0
            TT_EVERY_SECOND = 1
            ttLocalTimer = 2
            TMR_TYPE_30_SECS = 3
            TT_SLOW = 10
        End Enum

        Public Enum eTimerEventsDependingOnAppStatus
            tmrEvIndependentOfAppStatus = 0
            tmrEvDependingOnAppStatus_ProcessRunning = 1
        End Enum

        Private Class cSubscription
            Public oTarget As ITimerTarget
            Public eType As TIMER_TYPE
            Public bOnlyWhileRunning As Boolean
            Public dtNext As Date
        End Class

        Private WithEvents m_tmr As New Timer With {.Interval = 15}
        Private ReadOnly m_loSubscriptions As New List(Of cSubscription)
        Private ReadOnly m_qdtTicks As New Queue(Of Date)

        Private Shared Function IntervalMs(ByVal eType As TIMER_TYPE) As Integer
            Select Case eType
                Case TIMER_TYPE.AccVbLibFast : Return 100
                Case TIMER_TYPE.ttLocalTimer : Return 500
                Case TIMER_TYPE.TT_SLOW : Return 2000
                Case TIMER_TYPE.TMR_TYPE_30_SECS : Return 30000
                Case Else : Return 1000
            End Select
        End Function

        ''' <summary>
        ''' The subscriber (a cAccVbClass, AccVbForm or AccVbUserControl) gets evTimer every interval
        ''' of the type; with tmrEvDependingOnAppStatus_ProcessRunning only while the process runs.
        ''' </summary>
        Public Sub Subscribe(ByVal oSubscriber As Object, ByVal eType As TIMER_TYPE,
                             Optional ByVal eDepending As eTimerEventsDependingOnAppStatus = eTimerEventsDependingOnAppStatus.tmrEvIndependentOfAppStatus)
            Dim oTarget As ITimerTarget = TryCast(oSubscriber, ITimerTarget)
            If oTarget Is Nothing Then Throw New ArgumentException("Timer subscriber must be an AccVbLib class, form or user control")
            If m_loSubscriptions.Exists(Function(o) o.oTarget Is oTarget AndAlso o.eType = eType) Then Exit Sub
            m_loSubscriptions.Add(New cSubscription With {.oTarget = oTarget, .eType = eType,
                .bOnlyWhileRunning = (eDepending = eTimerEventsDependingOnAppStatus.tmrEvDependingOnAppStatus_ProcessRunning),
                .dtNext = Now.AddMilliseconds(IntervalMs(eType))})
            m_tmr.Enabled = True
        End Sub

        ''' <summary>
        ''' Ends the subscription of that type, or all of the subscriber's when no type is named.
        ''' </summary>
        Public Sub Unsubscribe(ByVal oSubscriber As Object, Optional ByVal eType As TIMER_TYPE = -1)
            m_loSubscriptions.RemoveAll(Function(o) o.oTarget Is oSubscriber AndAlso (eType = -1 OrElse o.eType = eType))
        End Sub

        ''' <summary>
        ''' Base ticks counted in the last second (64 is full reactivity).
        ''' </summary>
        Public ReadOnly Property TriggerPerSecond As Integer
            Get
                Return m_qdtTicks.Count
            End Get
        End Property

        Private Sub m_tmr_Tick(sender As Object, e As EventArgs) Handles m_tmr.Tick
            Dim dtNow As Date = Now
            m_qdtTicks.Enqueue(dtNow)
            Do While m_qdtTicks.Peek < dtNow.AddSeconds(-1)
                m_qdtTicks.Dequeue()
            Loop
            For Each o As cSubscription In m_loSubscriptions.ToArray
                If o.oTarget.IsDisposed Then
                    m_loSubscriptions.Remove(o)
                ElseIf dtNow >= o.dtNext Then
                    o.dtNext = dtNow.AddMilliseconds(IntervalMs(o.eType))
                    If o.bOnlyWhileRunning AndAlso AccVb_AppStatus() <> APPSTATUS.RUNNING Then Continue For
                    Try
                        o.oTarget.RaiseTimer(o.eType, IntervalMs(o.eType) / 1000)
                    Catch ex As Exception
                        LogMgr.LogMsg(o.oTarget, "Exception in evTimer: " & ex.ToString, cLogMgr.eLogMsgType.Errors)
                    End Try
                End If
            Next
        End Sub
    End Class

End Namespace
