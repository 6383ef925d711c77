Imports System.ComponentModel
Imports System.IO
Imports GaldeLia
Imports AccVbLib

''' <summary>
''' Walks every folder below each "|"-separated source root on a background worker and makes the
''' same relative folder below every destination root through cCreateMulDirAsync. It raises
''' evReady when the walk ends.
''' </summary>
Public Class cCopyMulDirStrucAsync
    Inherits cAccVbClass

    ''' <summary>
    ''' BackgroundWorker raises ProgressChanged and RunWorkerCompleted through the synchronization
    ''' context that is current when RunWorkerAsync is called. So when this object is made on the UI
    ''' thread, logging and the start of each folder creator happen on that thread, not on the
    ''' worker.
    ''' </summary>
    Private WithEvents m_bgw As BackgroundWorker
    ''' <summary>
    ''' Read by DoWork on the worker thread. The constructor sets it before the worker starts.
    ''' </summary>
    Private m_sSrcPathes As String
    Private m_sDstPathes As String

    Public Event evReady(ByRef sender As cCopyMulDirStrucAsync)

    Public Sub New(sSrcPathes As String, sDstPathes As String)
        Me.m_sSrcPathes = sSrcPathes
        Me.m_sDstPathes = sDstPathes
        MyBase.InstanceName = MyBase.InstanceName & "(" & Me.m_sSrcPathes & "-->" & sDstPathes & ")"

        Me.m_bgw = New BackgroundWorker
        ' Must be True before the worker calls ReportProgress, otherwise ReportProgress throws
        ' InvalidOperationException.
        Me.m_bgw.WorkerReportsProgress = True
        ' The worker starts only after both path fields are set, because DoWork reads them.
        Me.m_bgw.RunWorkerAsync()
    End Sub

    Private Sub m_bgw_DoWork(sender As Object, e As DoWorkEventArgs) Handles m_bgw.DoWork
        ' An empty source list reports nothing, but RunWorkerCompleted still runs and raises
        ' evReady.
        If Len(Me.m_sSrcPathes) = 0 Then Exit Sub
        For Each sSrcRoot As String In Split(Me.m_sSrcPathes, "|")
            Try
                ' ToList reads the whole tree before the first report. A folder that cannot be
                ' read anywhere below a root therefore makes that root report only the error. An
                ' empty item from two adjacent "|" also ends up in the Catch.
                For Each sDir As String In Directory.EnumerateDirectories(sSrcRoot, "*", SearchOption.AllDirectories).ToList()
                    ' Example: sSrcRoot = "D:\Out" and folder "D:\Out\a\b" give "\a\b\" below every
                    ' destination root.
                    If sDir.StartsWith(sSrcRoot) Then
                        ' A percentage of 1 marks a "|"-separated folder list for
                        ' cCreateMulDirAsync.
                        Me.m_bgw.ReportProgress(1, cMultipointFileX.ValidateMultipleFilePath(Me.m_sDstPathes, sDir.Substring(Len(sSrcRoot)) & "\"))
                    End If
                Next
            Catch ex As Exception
                ' A percentage of 0 marks an error text rather than folders.
                Me.m_bgw.ReportProgress(0, ex.Message)
            End Try
        Next
    End Sub

    Private Sub m_bgw_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles m_bgw.ProgressChanged
        ' Once the application leaves RUNNING, reports still queued are dropped, so no folder
        ' creators start during shutdown.
        If AccVb_AppStatus <> APPSTATUS.RUNNING Then Exit Sub
        If e.ProgressPercentage = 0 Then
            LogMgr.LogMsg(Me, "cCopyMulDirStrucAsync(" & Me.m_sSrcPathes & "): " & CStr(e.UserState), cLogMgr.eLogMsgType.Errors)
        Else
            ' Each reported folder gets its own creator. No reference is kept; the creator runs
            ' its own worker and disposes itself.
            Dim oCreateDir As New cCreateMulDirAsync(CStr(e.UserState))
        End If
    End Sub

    Private Sub m_bgw_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles m_bgw.RunWorkerCompleted
        If AccVb_AppStatus = APPSTATUS.RUNNING Then
            ' This fires when the walk ends, but the creators it started may still be running. The
            ' folders can be missing when evReady arrives.
            RaiseEvent evReady(Me)
        End If
    End Sub
End Class
