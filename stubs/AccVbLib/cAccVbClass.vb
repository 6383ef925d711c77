' Stand-in for the maker's base library AccVbLib: the base types (class, form, user control), the
' object manager and the windows that list the live and the pending objects.
Namespace AccVbLib

    ''' <summary>
    ''' What frmTimerMgr calls to raise a subscriber's evTimer.
    ''' </summary>
    Friend Interface ITimerTarget
        Sub RaiseTimer(ByVal eTimerType As frmTimerMgr.TIMER_TYPE, ByVal dblTimerValue As Double)
        ReadOnly Property IsDisposed As Boolean
    End Interface

    ''' <summary>
    ''' Base class: listed in ObjectMgr while alive; Dispose raises evDispose once and ends the
    ''' object's timer subscriptions.
    ''' </summary>
    Public Class cAccVbClass
        Implements IDisposable, ITimerTarget

        Public Event evDispose()
        Public Event evTimer(ByVal eTimerType As frmTimerMgr.TIMER_TYPE, ByVal dblTimerValue As Double)

        Private m_bDisposed As Boolean = False

        Public Property InstanceName As String

        Public Sub New()
            InstanceName = Me.GetType.ToString
            ObjectMgr.Subscribe(Me)
        End Sub

        Public ReadOnly Property IsDisposed As Boolean Implements ITimerTarget.IsDisposed
            Get
                Return m_bDisposed
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            If m_bDisposed Then Exit Sub
            m_bDisposed = True
            RaiseEvent evDispose()
            TimerMgr.Unsubscribe(Me)
            ObjectMgr.Unsubscribe(Me)
            PendingObjects.Unsubscribe(Me)
        End Sub

        Private Sub RaiseTimer(ByVal eTimerType As frmTimerMgr.TIMER_TYPE, ByVal dblTimerValue As Double) Implements ITimerTarget.RaiseTimer
            RaiseEvent evTimer(eTimerType, dblTimerValue)
        End Sub

        Public Overrides Function ToString() As String
            Return InstanceName
        End Function
    End Class

    Public Class AccVbForm
        Inherits Form
        Implements ITimerTarget

        Public Event evTimer(ByVal eTimerType As frmTimerMgr.TIMER_TYPE, ByVal dblTimerValue As Double)

        Private Sub RaiseTimer(ByVal eTimerType As frmTimerMgr.TIMER_TYPE, ByVal dblTimerValue As Double) Implements ITimerTarget.RaiseTimer
            RaiseEvent evTimer(eTimerType, dblTimerValue)
        End Sub

        Private ReadOnly Property IsDisposedForTimer As Boolean Implements ITimerTarget.IsDisposed
            Get
                Return IsDisposed
            End Get
        End Property
    End Class

    Public Class AccVbUserControl
        Inherits UserControl
        Implements ITimerTarget

        Public Event evDispose(ByVal bDisposing As Boolean)
        Public Event evTimer(ByVal eTimerType As frmTimerMgr.TIMER_TYPE, ByVal dblTimerValue As Double)

        Public Property InstanceName As String

        Public Sub New()
            InstanceName = Me.GetType.ToString
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not IsDisposed Then
                RaiseEvent evDispose(disposing)
                TimerMgr.Unsubscribe(Me)
            End If
            MyBase.Dispose(disposing)
        End Sub

        Private Sub RaiseTimer(ByVal eTimerType As frmTimerMgr.TIMER_TYPE, ByVal dblTimerValue As Double) Implements ITimerTarget.RaiseTimer
            RaiseEvent evTimer(eTimerType, dblTimerValue)
        End Sub

        Private ReadOnly Property IsDisposedForTimer As Boolean Implements ITimerTarget.IsDisposed
            Get
                Return IsDisposed
            End Get
        End Property
    End Class

    Public Class cObjectMgr
        ''' <summary>
        ''' Disposes the object and sets the variable to Nothing.
        ''' </summary>
        Public Shared Sub DisposeObj(ByRef o As Object)
            If TypeOf o Is IDisposable Then DirectCast(o, IDisposable).Dispose()
            o = Nothing
        End Sub

        Public Shared Sub DisposeObj(Of T)(ByRef o As T)
            Dim oDisposable As IDisposable = TryCast(o, IDisposable)
            If oDisposable IsNot Nothing Then oDisposable.Dispose()
            o = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' A tool window: refreshes its content every second while visible and hides instead of closing
    ''' when the user closes it.
    ''' </summary>
    Public MustInherit Class frmToolWindow
        Inherits AccVbForm

        Protected MustOverride Sub RefreshContent()

        Private Sub Me_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
            If Visible Then
                TimerMgr.Subscribe(Me, frmTimerMgr.TIMER_TYPE.TT_EVERY_SECOND)
                RefreshContent()
            Else
                TimerMgr.Unsubscribe(Me)
            End If
        End Sub

        Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
            If e.CloseReason = CloseReason.UserClosing Then e.Cancel = True : Hide()
        End Sub

        Private Sub Me_evTimer(ByVal eTimerType As frmTimerMgr.TIMER_TYPE, ByVal dblTimerValue As Double) Handles Me.evTimer
            RefreshContent()
        End Sub
    End Class

    ''' <summary>
    ''' A window listing objects (ObjectMgr: the live ones, PendingObjects: those with unsaved work).
    ''' Objects are held weakly, so the list shows only those still alive.
    ''' </summary>
    Public Class frmObjList
        Inherits frmToolWindow

        Public WithEvents lb As New ListBox With {.Dock = DockStyle.Fill}
        Private ReadOnly m_lwr As New List(Of WeakReference)

        Public Sub New(ByVal sTitle As String)
            Text = " " & sTitle
            Controls.Add(lb)
        End Sub

        Public Sub Subscribe(ByVal o As Object)
            SyncLock m_lwr
                m_lwr.Add(New WeakReference(o))
            End SyncLock
        End Sub

        Public Sub Unsubscribe(ByVal o As Object)
            SyncLock m_lwr
                m_lwr.RemoveAll(Function(wr) wr.Target Is o OrElse Not wr.IsAlive)
            End SyncLock
        End Sub

        Public Function GetObjects() As List(Of Object)
            SyncLock m_lwr
                m_lwr.RemoveAll(Function(wr) Not wr.IsAlive)
                Return m_lwr.Select(Function(wr) wr.Target).Where(Function(o) o IsNot Nothing).ToList
            End SyncLock
        End Function

        Protected Overrides Sub RefreshContent()
            lb.BeginUpdate()
            lb.Items.Clear()
            For Each o As Object In GetObjects()
                lb.Items.Add(o.ToString)
            Next
            lb.EndUpdate()
        End Sub
    End Class

End Namespace
