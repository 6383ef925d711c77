Imports System.ComponentModel
Imports System.IO
Imports AccVbLib

''' <summary>
''' Makes each "|"-separated folder that does not exist yet on a background worker, counts each one
''' made in frmSystemMonitor and disposes itself when done.
''' </summary>
Public Class cCreateMulDirAsync
    Inherits cAccVbClass

    Private WithEvents m_bgw As BackgroundWorker
    ''' <summary>
    ''' Empty items from the "|" split are skipped.
    ''' </summary>
    Private m_sPathes As String
    ''' <summary>
    ''' Written only by DoWork and read in RunWorkerCompleted, which runs after DoWork has returned,
    ''' so no lock is taken.
    ''' </summary>
    Private m_iCreated As Integer = 0
    Private m_sErr As String = ""

    Public Sub New(sPathes As String)
        Me.m_sPathes = sPathes
        MyBase.InstanceName = MyBase.InstanceName & "(" & Me.m_sPathes & ")"

        Me.m_bgw = New BackgroundWorker
        Me.m_bgw.RunWorkerAsync()
    End Sub

    Private Sub m_bgw_DoWork(sender As Object, e As DoWorkEventArgs) Handles m_bgw.DoWork
        For Each sPath As String In Split(Me.m_sPathes, "|")
            If Len(sPath) = 0 Then Continue For
            Try
                ' Only folders missing beforehand are counted. CreateDirectory also makes missing
                ' parents without counting them: "X:\a\b" with neither existing counts 1.
                If Not Directory.Exists(sPath) Then
                    Directory.CreateDirectory(sPath)
                    Me.m_iCreated += 1
                End If
            Catch ex As Exception
                ' A failing path does not stop the loop. All errors are logged together once the
                ' worker is done.
                Me.m_sErr &= sPath & ": " & ex.Message & " "
            End Try
        Next
    End Sub

    Private Sub m_bgw_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles m_bgw.RunWorkerCompleted
        If Len(Me.m_sErr) Then LogMgr.LogMsg(Me, "Can not create " & Me.m_sErr, cLogMgr.eLogMsgType.Errors)
        ' Called even when the count is 0.
        frmSystemMonitor.DirectoriesCreated(Me, Me.m_iCreated)
        ' The object is disposed after reporting and must not be used afterwards.
        Me.Dispose()
    End Sub
End Class
