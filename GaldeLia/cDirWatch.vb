Imports System.IO
Imports System.Text
Imports AccVbLib

''' <summary>
''' Watches every "|"-separated root through cCreateFileWatcherAsync and reports what the watchers
''' see through evFileEvent: once per path, after the path has been quiet for a moment, on the UI
''' thread, with the path written as the root as the caller gave it plus the event's relative name.
''' The fourth constructor argument bReportDeleted decides whether Deleted events are reported too;
''' with False only Created and Changed are. An auto test writes a test file into each root at an
''' interval and keeps the LED green while its events arrive.
''' </summary>
Public Class cDirWatch
    Inherits cAccVbClass

#Region "Declarations"
    ''' <summary>
    ''' Time values are .NET ticks of 100 ns: a path is reported after 0.5 s without events.
    ''' </summary>
    Private Const cnstQuietTicks As Long = 5000000
    Private Const cnstTestIntervalSec As Integer = 5
    Private Const cnstTestTimeOverSec As Integer = 10

    Private ReadOnly m_sPathes As String
    Private ReadOnly m_asRoots() As String
    Private ReadOnly m_bIncludeSubdirectories As Boolean
    Private ReadOnly m_bReportDeleted As Boolean
    Private ReadOnly m_afsw() As FileSystemWatcher
    Private ReadOnly m_acfswa() As cCreateFileWatcherAsync
    Private m_iAnswered As Integer = 0
    Private ReadOnly m_sbErr As New StringBuilder
    ''' <summary>
    ''' The pending events by path, filled by the watchers' threads; SyncLock it.
    ''' </summary>
    Private ReadOnly m_dicEvents As New Dictionary(Of String, cFileEvent)

    Private m_oLed As ctlLed
    Private m_sTestFileName As String = ""
    Private m_bAutoTest As Boolean = False
    Private m_dtNextTest As Date
    Private ReadOnly m_adtTestSent() As Date
    Private ReadOnly m_abTestSeen() As Boolean
    Private ReadOnly m_abTestOk() As Boolean
#End Region

#Region "Events"
    Public Event evWatchStarted(ByVal sPathes As String, ByVal sErr As String)
    Public Event evFileEvent(ByVal sPath As String, ByVal eFET As FileEventType)
    Public Event evTestFileTimeOver()
#End Region

#Region "Constructor / Dispose"
    Public Sub New(ByVal sPathes As String, ByVal sFilter As String, ByVal bIncludeSubdirectories As Boolean,
                   ByVal bReportDeleted As Boolean, ByVal eNotifyFilters As NotifyFilters)
        m_sPathes = sPathes
        m_bIncludeSubdirectories = bIncludeSubdirectories
        m_bReportDeleted = bReportDeleted
        InstanceName = InstanceName & "(" & sPathes & ")"
        m_asRoots = Split(sPathes, "|").Where(Function(s) Len(s) > 0).ToArray
        ReDim m_afsw(m_asRoots.Length - 1)
        ReDim m_acfswa(m_asRoots.Length - 1)
        ReDim m_adtTestSent(m_asRoots.Length - 1)
        ReDim m_abTestSeen(m_asRoots.Length - 1)
        ReDim m_abTestOk(m_asRoots.Length - 1)
        For i As Integer = 0 To m_asRoots.Length - 1
            ' Mono's watcher reports nothing for a path that ends in a separator.
            m_acfswa(i) = New cCreateFileWatcherAsync(m_asRoots(i).TrimEnd("\"c, "/"c), sFilter, eNotifyFilters)
            AddHandler m_acfswa(i).evReady, AddressOf m_acfswa_evReady
        Next
        TimerMgr.Subscribe(Me, frmTimerMgr.TIMER_TYPE.AccVbLibFast)
    End Sub

    Private Sub Me_evDispose() Handles Me.evDispose
        m_bAutoTest = False
        For i As Integer = 0 To m_asRoots.Length - 1
            If m_afsw(i) IsNot Nothing Then
                m_afsw(i).EnableRaisingEvents = False
                m_afsw(i).Dispose()
                m_afsw(i) = Nothing
            End If
            DeleteTestFile(i)
        Next
    End Sub
#End Region

#Region "Auto test"
    ''' <summary>
    ''' sTestFileName names the test file written into each root; empty gives "~&lt;sName&gt;.dirwatchtest".
    ''' </summary>
    Public Sub InitAutoTest(ByVal sName As String, ByVal oLed As ctlLed, ByVal sTestFileName As String)
        m_oLed = oLed
        m_sTestFileName = If(Len(sTestFileName), sTestFileName, "~" & sName & ".dirwatchtest")
        m_oLed?.SetStat(ctlLed.LEDSTATUS.LEDSTATUS_YELLOW)
    End Sub

    Public Sub StartAutoTest()
        If Len(m_sTestFileName) = 0 Then Exit Sub
        m_bAutoTest = True
        m_dtNextTest = Now
    End Sub

    Private Function TestFilePath(ByVal i As Integer) As String
        Return Path.Combine(m_asRoots(i).TrimEnd("\"c, "/"c), m_sTestFileName)
    End Function

    Private Sub DeleteTestFile(ByVal i As Integer)
        If Len(m_sTestFileName) = 0 Then Exit Sub
        Try
            If File.Exists(TestFilePath(i)) Then File.Delete(TestFilePath(i))
        Catch ex As Exception
            LogMgr.LogMsg(Me, "Can not delete test file '" & TestFilePath(i) & "': " & ex.Message, cLogMgr.eLogMsgType.Warnings)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a test file into each root and judges the answers: green once every root's event
    ''' came in; disconnected (and evTestFileTimeOver) when the file cannot be written, or its event
    ''' or a root's watcher stays away past the time limit.
    ''' </summary>
    Private Sub RunAutoTest()
        Dim bFailed As Boolean = False
        For i As Integer = 0 To m_asRoots.Length - 1
            Dim bSeen As Boolean
            SyncLock m_dicEvents
                bSeen = m_abTestSeen(i)
                m_abTestSeen(i) = False
            End SyncLock
            If bSeen Then
                DeleteTestFile(i)
                m_adtTestSent(i) = Nothing
                m_abTestOk(i) = True
            ElseIf m_adtTestSent(i) <> Nothing AndAlso Now > m_adtTestSent(i).AddSeconds(cnstTestTimeOverSec) Then
                bFailed = True
            End If
            If m_afsw(i) Is Nothing Then
                ' Counted as a test file sent whose event stays away.
                If m_adtTestSent(i) = Nothing Then m_adtTestSent(i) = Now
                Continue For
            End If
            If m_adtTestSent(i) = Nothing AndAlso Now >= m_dtNextTest Then
                Try
                    File.WriteAllText(TestFilePath(i), DateAndTimeLib.DAT_GetCurrentTimeInDisplayFormat)
                    m_adtTestSent(i) = Now
                Catch ex As Exception
                    LogMgr.LogMsg(Me, "Can not write test file '" & TestFilePath(i) & "': " & ex.Message, cLogMgr.eLogMsgType.Errors)
                    m_abTestOk(i) = False
                    bFailed = True
                End Try
            End If
        Next
        If Now >= m_dtNextTest Then m_dtNextTest = Now.AddSeconds(cnstTestIntervalSec)
        If m_oLed Is Nothing Then Exit Sub
        If bFailed Then
            If m_oLed.LedStat(False) <> ctlLed.LEDSTATUS.LEDSTATUS_DISCONNECTED Then
                m_oLed.SetStat(ctlLed.LEDSTATUS.LEDSTATUS_DISCONNECTED)
                RaiseEvent evTestFileTimeOver()
            End If
        ElseIf Array.TrueForAll(m_abTestOk, Function(b) b) Then
            m_oLed.SetStat(ctlLed.LEDSTATUS.LEDSTATUS_GREEN)
        End If
    End Sub
#End Region

#Region "Watcher events"
    Private Sub m_acfswa_evReady(ByVal sender As Object, ByVal fsw As FileSystemWatcher, ByVal sErr As String)
        Dim i As Integer = Array.IndexOf(m_acfswa, sender)
        RemoveHandler m_acfswa(i).evReady, AddressOf m_acfswa_evReady
        m_acfswa(i) = Nothing
        If IsDisposed Then
            fsw?.Dispose()
            Exit Sub
        End If
        If sErr Is Nothing Then
            fsw.IncludeSubdirectories = m_bIncludeSubdirectories
            AddHandler fsw.Created, Sub(o, e) Collect(i, e.Name, FileEventType.Created)
            AddHandler fsw.Changed, Sub(o, e) Collect(i, e.Name, FileEventType.Changed)
            AddHandler fsw.Deleted, Sub(o, e) Collect(i, e.Name, FileEventType.Deleted)
            AddHandler fsw.Renamed, Sub(o, e) Collect(i, e.Name, FileEventType.Created)
            AddHandler fsw.Error, Sub(o, e) Collect(i, "", FileEventType.Error_BufferOverflow)
            m_afsw(i) = fsw
        Else
            LogMgr.LogMsg(Me, sErr, cLogMgr.eLogMsgType.Errors)
            m_sbErr.AppendLine(sErr)
        End If
        m_iAnswered += 1
        If m_iAnswered = m_asRoots.Length Then RaiseEvent evWatchStarted(m_sPathes, m_sbErr.ToString)
    End Sub

    ''' <summary>
    ''' Runs on the watcher's thread: the test file only marks its root as seen; other events are
    ''' kept by path until the path has been quiet.
    ''' </summary>
    Private Sub Collect(ByVal i As Integer, ByVal sRelName As String, ByVal eFET As FileEventType)
        If eFET = FileEventType.Deleted AndAlso Not m_bReportDeleted Then Exit Sub
        Dim sPath As String = m_asRoots(i) & sRelName
        SyncLock m_dicEvents
            If Len(m_sTestFileName) AndAlso sRelName = m_sTestFileName Then
                If eFET <> FileEventType.Deleted Then m_abTestSeen(i) = True
                Exit Sub
            End If
            Dim oEvent As cFileEvent = Nothing
            If m_dicEvents.TryGetValue(sPath, oEvent) Then
                oEvent.FET = eFET
                oEvent.UpdateTimeCode()
            Else
                m_dicEvents.Add(sPath, New cFileEvent(sPath, eFET))
            End If
        End SyncLock
    End Sub

    Private Sub Me_evTimer(ByVal eTimerType As frmTimerMgr.TIMER_TYPE, ByVal dblTimerValue As Double) Handles Me.evTimer
        Dim loReady As New List(Of cFileEvent)
        Dim i64Limit As Long = Now.ToUniversalTime.Ticks - cnstQuietTicks
        SyncLock m_dicEvents
            For Each oEvent As cFileEvent In m_dicEvents.Values
                If oEvent.TimeCode <= i64Limit Then loReady.Add(oEvent)
            Next
            For Each oEvent As cFileEvent In loReady
                m_dicEvents.Remove(oEvent.Path)
            Next
        End SyncLock
        For Each oEvent As cFileEvent In loReady
            If IsDisposed Then Exit Sub
            RaiseEvent evFileEvent(oEvent.Path, oEvent.FET)
        Next
        If m_bAutoTest AndAlso Not IsDisposed Then RunAutoTest()
    End Sub
#End Region

End Class
