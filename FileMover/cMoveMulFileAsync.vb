Imports System.ComponentModel
Imports System.IO
Imports GaldeLia
Imports AccVbLib

''' <summary>
''' Walks all source folders on a background worker and starts one cMoveFileAsync per file found. It
''' raises evReady when the walk ends.
''' </summary>
Public Class cMoveMulFileAsync
    Inherits cAccVbClass

    Private WithEvents m_bgw As BackgroundWorker
    Private m_sSrcPathes As String
    Private m_sDstPathes As String
    Private m_sErr As String = ""

#Region "Declarations"
    Private Class cFileMove
        Private m_sSrcPath As String
        Private m_sDstPath As String
        Public Sub New(ByVal sSrcPath As String, ByVal sDstPath As String)
            Me.m_sSrcPath = sSrcPath
            Me.m_sDstPath = sDstPath
        End Sub

        Public ReadOnly Property SrcPath() As String
            Get
                Return Me.m_sSrcPath
            End Get
        End Property

        Public ReadOnly Property DstPath() As String
            Get
                Return Me.m_sDstPath
            End Get
        End Property

    End Class
#End Region
#Region "Events"
    Public Event evReady(sender As cMoveMulFileAsync)
#End Region

    ''' <summary>
    ''' Source folders are separated by "|". The walk starts at once, inside the constructor.
    ''' </summary>
    Public Sub New(sSrcPathes As String, sDstPathes As String)
        Me.m_sSrcPathes = sSrcPathes
        Me.m_sDstPathes = sDstPathes
        MyBase.InstanceName = MyBase.InstanceName & "(" & Me.m_sSrcPathes & "-->" & sDstPathes & ")"

        Me.m_bgw = New BackgroundWorker
        ' Required, otherwise ReportProgress throws an InvalidOperationException.
        Me.m_bgw.WorkerReportsProgress = True
        Me.m_bgw.RunWorkerAsync()
    End Sub

    Private Sub m_bgw_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles m_bgw.DoWork
        Dim asSrcPathes() As String
        Dim sSrcRoot As String
        Dim oFilesList As List(Of String)
        Dim sFile As String
        Dim sFileRelPath As String
        On Error GoTo ErrExit
        ' Len of an empty or Nothing source list is 0, so nothing is enumerated and the worker
        ' completes at once.
        If Len(Me.m_sSrcPathes) Then
            asSrcPathes = Split(Me.m_sSrcPathes, "|")
            For Each sSrcRoot In asSrcPathes
                ' ToList reads the whole folder tree before any file is reported. A tree that can not
                ' be read leaves the list at Nothing, so no list of an earlier root is used again.
                oFilesList = Nothing
                oFilesList = Directory.EnumerateFiles(sSrcRoot, "*", SearchOption.AllDirectories).ToList()
                If oFilesList IsNot Nothing Then
                    For Each sFile In oFilesList
                        sFileRelPath = ""
                        If Len(sFile) Then
                            ' Get the path of the file excluding filename
                            If sFile.StartsWith(sSrcRoot) Then
                                ' Get the relative path of the file and remove sSrcRoot from it.
                                ' With this technique errors caused my mixed lower and upper characters like accvblib and accvbLIb are eliminated
                                sFileRelPath = Path.GetDirectoryName(sFile).Substring(Len(sSrcRoot))
                                ' Example: sSrcRoot = "C:\In" and file "C:\In\a\b.txt" give "\a" and the
                                ' pattern "\a\*", and a file directly in C:\In gives "\*". Only
                                ' files whose path begins with sSrcRoot exactly as written are queued.
                                ' Each file is handed to ProgressChanged, where the move is
                                ' created, and the percentage 1 carries no meaning.
                                Me.m_bgw.ReportProgress(1, New cFileMove(sFile, cMultipointFileX.ValidateMultipleFilePath(Me.m_sDstPathes, sFileRelPath & "\*")))
                            End If
                        End If
                    Next
                End If
            Next
        End If

        Exit Sub
' After an error, execution resumes at the statement following the one that failed, so the walk
' continues. A folder tree that could not be read (the list is still Nothing) is kept for ErrText.
ErrExit:
        If oFilesList Is Nothing Then Me.m_sErr &= sSrcRoot & ": " & Err.Description & " "

        Resume Next

    End Sub

    Private Sub m_bgw_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles m_bgw.ProgressChanged
        Dim o As cMoveMulFileAsync.cFileMove
        If AccVb_AppStatus = APPSTATUS.RUNNING Then
            o = TryCast(e.UserState, cMoveMulFileAsync.cFileMove)
            If o Is Nothing Then
                LogMgr.LogMsg(Me, "cMoveMulFileAsync.m_bgw_ProgressChanged: e.UserState as cFileMove is nothing", cLogMgr.eLogMsgType.FlowTracking)
            ElseIf Len(o.SrcPath) = 0 Then
                LogMgr.LogMsg(Me, "cMoveMulFileAsync.m_bgw_ProgressChanged: o.SrcPath is empty", cLogMgr.eLogMsgType.FlowTracking)
            Else
                LogMgr.LogMsg(Me, "MoveFileAsync(" & o.SrcPath & ", " & o.DstPath & ") by cMoveMulFileAsync(" & Me.m_sSrcPathes & ", " & Me.m_sDstPathes & ").m_bgw.ProgressChanged", cLogMgr.eLogMsgType.Info)
                ' Created only when UserState is a cFileMove with a non-empty source path.
                Dim oMoveFile As New cMoveFileAsync(o.SrcPath, o.DstPath)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The errors of the walk, empty when every source folder was read.
    ''' </summary>
    Public ReadOnly Property ErrText As String
        Get
            Return Me.m_sErr
        End Get
    End Property

    Private Sub m_bgw_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_bgw.RunWorkerCompleted
        If AccVb_AppStatus = APPSTATUS.RUNNING Then
            If Len(Me.m_sErr) Then LogMgr.LogMsg(Me, "cMoveMulFileAsync(" & Me.m_sSrcPathes & "): " & Me.m_sErr, cLogMgr.eLogMsgType.Errors)
            ' Raised when the walk ends. Moves started from ProgressChanged may still be running.
            RaiseEvent evReady(Me)
        End If
    End Sub
End Class
