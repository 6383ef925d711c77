' Keeps a parameter dictionary in step with a shared file that other instances may also write.
' File content reported by m_afs is parsed and merged into m_oCurParams, and the dictionary's
' change events are passed on to subscribers. Local edits from ChangeParam are queued in
' m_oNewParamsFromMe and flushed by StoreLocalParams on the next local timer tick. That flush only
' happens once the first file content has set m_bDataValid. MarkForDispose flushes any pending
' edits before leaving PendingObjects.
Option Strict Off
Option Explicit On

Imports AccVbLib

Public Class cSharedParamFile
    Inherits cAccVbClass

    'Item 1085 Implement hearing of another instance of non-volatile params
    Private WithEvents m_oCurParams As New cStringDic
    ''' <summary>
    ''' Local edits not yet written; they are merged into m_oCurParams and the file by
    ''' StoreLocalParams, then cleared.
    ''' </summary>
    Private m_oNewParamsFromMe As New cStringDic

    Private m_bDataValid As Boolean = False
    ''' <summary>
    ''' Raised while file content is merged or evParamsLoaded is raised, so ChangeParam calls from
    ''' event handlers are dropped and return False.
    ''' </summary>
    Private m_bDisableChangeParam As Boolean = False
    ''' <summary>
    ''' Holds the flag from the most recent ChangeParam call and applies it to the whole queued
    ''' batch.
    ''' </summary>
    Private m_bLocalEvents As Boolean = False
    Private m_bTimerSubscribed As Boolean = False
    Private m_bDisposePending As Boolean = False

    Private WithEvents m_afs As cActiveFileString

    ''' <summary>
    ''' Without a file path, no file watcher is created and the object is not registered in
    ''' PendingObjects.
    ''' </summary>
    Public Sub New(Optional ByVal sFilePath As String = Nothing, Optional ByVal sKey As String = Nothing, Optional enc As System.Text.Encoding = Nothing, Optional em As cEncryptOnDemand.eEncryptionMethod = 0)
        MyBase.New()
        If Not sFilePath Is Nothing Then
            InstanceName = Me.GetType.ToString & "[" & sFilePath & "]"
            PendingObjects.Subscribe(Me)
            m_afs = New cActiveFileString(sFilePath,,enc,,True,,sKey,,, em)
        End If
    End Sub
    Public Event evNewFileContent(ByVal sender As Object, ByRef sFileContent As String)
    Public Event evParamsLoaded(ByVal sender As Object)
    Public Event evParamsChanged(ByVal sender As Object)
    Public Event evParamChanged(ByVal sender As Object, ByVal sParamName As String, ByVal sParamValue As String)

    Public ReadOnly Property DataValid As Boolean
        Get
            DataValid = m_bDataValid
        End Get
    End Property
    Public ReadOnly Property FilePath As String
        Get
            FilePath = m_afs.FilePath
        End Get
    End Property

    Private Sub Me_evDispose() Handles Me.evDispose
        TimerMgr.Unsubscribe(Me, TIMER_TYPE.ttLocalTimer)
        ' Any text still queued here means local edits never reached the file.
        If Len(m_oNewParamsFromMe.sList) Then
            LogMsg(".Dispose was called while params were not saved:" & vbNewLine & m_oNewParamsFromMe.sList, cLogMgr.eLogMsgType.Warnings)
        End If
        If Not (m_afs Is Nothing) Then
            m_afs.MarkForDispose()
        End If

        cObjectMgr.DisposeObj(m_oCurParams)
        cObjectMgr.DisposeObj(m_oNewParamsFromMe)
    End Sub
    ''' <summary>
    ''' With nothing queued, the object leaves PendingObjects at once; otherwise StoreLocalParams
    ''' leaves it after flushing. If data is not yet valid, that flush waits until the file content
    ''' first arrives.
    ''' </summary>
    Sub MarkForDispose()
        m_bDisposePending = True
        If Len(m_oNewParamsFromMe.sList) = 0 Then
            PendingObjects.Unsubscribe(Me)
        Else
            If m_bDataValid Then
                StoreLocalParams()
            End If
        End If
    End Sub
    Public Overrides Function ToString() As String
        ToString = InstanceName
    End Function

    ''' <summary>
    ''' Queues a value and subscribes the local timer only for the first edit of a batch, so many
    ''' calls between ticks cause one file write.
    ''' </summary>
    Public Function ChangeParam(ByVal sParamName As String, ByVal sParamValue As String, Optional ByVal bLocalEvent As Boolean = False) As Boolean

        If m_bDisableChangeParam Then Exit Function

        m_bLocalEvents = bLocalEvent
        m_oNewParamsFromMe.SetValue(sParamName, sParamValue)

        If m_bTimerSubscribed Then Return True
        m_bTimerSubscribed = True
        TimerMgr.Subscribe(Me, frmTimerMgr.TIMER_TYPE.ttLocalTimer)
        Return True
    End Function
    Public Function ChangeParam(kvp As KeyValuePair(Of String, String), Optional bLocalEvent As Boolean = False) As Boolean
        ChangeParam = Me.ChangeParam(kvp.Key, kvp.Value, bLocalEvent)
    End Function
    Public Function ExistValue(ByVal sParamName As String) As Boolean
        If m_oCurParams Is Nothing Then Return False
        ExistValue = m_oCurParams.ExistValue(sParamName)
    End Function
    Public Function GetValue(ByVal sParamName As String, Optional ByVal sDefault As String = "") As String
        If m_oCurParams Is Nothing Then Return ""
        GetValue = m_oCurParams.GetValue(sParamName, sDefault)
    End Function

    Public ReadOnly Property Params As String()
        Get
            If m_oCurParams Is Nothing Then Return Nothing
            Params = Split(m_oCurParams.sList, m_oCurParams.ItemSeparator)
        End Get
    End Property
    ''' <summary>
    ''' Re-raises evParamChanged for every current parameter, skipping empty names, so a late
    ''' subscriber can pick up the full state.
    ''' </summary>
    Public Sub Refresh()
        If m_bDisposePending Then Exit Sub
        If IsDisposed() Then Exit Sub
        For Each sParamName In m_oCurParams.GetParamNames()
            If Len(sParamName) = 0 Then Continue For
            RaiseEvent evParamChanged(Me, sParamName, m_oCurParams.GetValue(sParamName, ""))
        Next
    End Sub

    ''' <summary>
    ''' Before the first file content arrives, this exits without unsubscribing, so the timer keeps
    ''' firing and the queue waits until the data is valid.
    ''' </summary>
    Private Sub cSharedParamFile_evTimer(eTimerType As frmTimerMgr.TIMER_TYPE, dblTimerValue As Double) Handles Me.evTimer
        If Not m_bDataValid Then Exit Sub
        m_bTimerSubscribed = False
        TimerMgr.Unsubscribe(Me, TIMER_TYPE.ttLocalTimer)
        ' Once disposal is pending, writing is left to MarkForDispose.
        If m_bDisposePending Then Exit Sub
        StoreLocalParams()
    End Sub
    Private Sub m_afs_evFileChanged(sender As cActiveFile) Handles m_afs.evContentValid, m_afs.evFileChanged
        If m_oCurParams Is Nothing Then Exit Sub
        ' Checked before the merge, so edits queued before this file change are written on top of
        ' the content just read.
        Dim bNewFromMe As Boolean = Len(m_oNewParamsFromMe.sList) > 0

        m_bDisableChangeParam = True
        Dim sFileContent As String = m_afs.FileContent

        ' The content is passed ByRef, so a subscriber can change the text before it is parsed.
        RaiseEvent evNewFileContent(Me, sFileContent)

        Dim oNew As New cStringDic(sFileContent)
        m_oCurParams.Merge(oNew, True, True, False)

        m_bDisableChangeParam = False

        If bNewFromMe Then
            StoreLocalParams()
        End If
        ' evParamsLoaded is raised only on the first valid content. Later changes reach
        ' subscribers only through the dictionary's events.
        If m_bDataValid Then
            cObjectMgr.DisposeObj(oNew)
            Exit Sub
        End If
        m_bDataValid = True
        If m_bDisposePending Then
            cObjectMgr.DisposeObj(oNew)
            Exit Sub
        End If
        If IsDisposed() Then
            cObjectMgr.DisposeObj(oNew)
            Exit Sub
        End If
        m_bDisableChangeParam = True
        RaiseEvent evParamsLoaded(Me)
        m_bDisableChangeParam = False
        cObjectMgr.DisposeObj(oNew)
    End Sub
    Private Sub m_afs_evReadError(sender As cActiveFile, iErr As Integer, sErr As String) Handles m_afs.evReadError
        AccVb_Msg(Me, AccVb_ERROR, Me.GetType.ToString & ".Read", f_oMultiLang.GetText(54, "Fehler %0: %1", {iErr, sErr}), , , , "SharedParamFileAccessFailed", MSG_ACCEPTSTAT.msgAbort)
    End Sub
    Private Sub m_afs_evWriteError(sender As cActiveFile, iErr As Integer, sErr As String) Handles m_afs.evWriteError
        AccVb_Msg(Me, AccVb_ERROR, Me.GetType.ToString & ".Write", f_oMultiLang.GetText(54, "Fehler %0: %1", {iErr, sErr}), , , , "SharedParamFileAccessFailed", MSG_ACCEPTSTAT.msgAbort)
    End Sub
    Private Sub m_oCurParams_evChanged(sender As Object) Handles m_oCurParams.evChanged
        If m_bDisposePending Then Exit Sub
        If IsDisposed() Then Exit Sub
        RaiseEvent evParamsChanged(Me)
    End Sub
    Private Sub m_oCurParams_evParamChanged(sender As Object, ByVal sParamName As String, ByVal sParamValue As String) Handles m_oCurParams.evParamChanged
        If m_bDisposePending Then Exit Sub
        If IsDisposed() Then Exit Sub
        RaiseEvent evParamChanged(Me, sParamName, sParamValue)
    End Sub

    ''' <summary>
    ''' Merges the queued edits into the current parameters and writes the file only if the merge
    ''' reported a change. That write adds a "lastupdate" entry with the current UTC time. The queue
    ''' is cleared even when nothing changed.
    ''' </summary>
    Private Sub StoreLocalParams()
        If IsDisposed() Then
            LogMsg(".StoreLocalParams was called while Me was disposed", cLogMgr.eLogMsgType.Errors)
            Exit Sub
        End If
        'Item 1158 File not written

        If Len(m_oNewParamsFromMe.sList) Then
            ' If the dictionary is gone, the queue stays unwritten.
            If Not (m_oCurParams Is Nothing) Then
                Dim ResultOfMerge = m_oCurParams.Merge(m_oNewParamsFromMe, True, m_bLocalEvents, False)
                If ResultOfMerge.Changed Then
                    'Item 1080
                    m_oCurParams.SetValue("lastupdate", DateAndTimeLib.DAT_GetCurrentTimeInUTC17)
                    m_afs.FileContent = m_oCurParams.sList
                End If
                m_oNewParamsFromMe.sList = ""
            End If
        End If
        ' Finishes a disposal started by MarkForDispose once the edits have been flushed.
        If m_bDisposePending Then
            PendingObjects.Unsubscribe(Me)
        End If
    End Sub
    Private Sub LogMsg(ByVal sMsg As String, lmt As Integer)
        LogMgr.LogMsg(Me, InstanceName & sMsg, lmt)
    End Sub
End Class
