Imports GaldeLia
Imports AccVbLib

''' <summary>
''' Moves one file. It copies the file to every destination in the destination path, then deletes
''' the source once every copy has succeeded. Each instance handles exactly one source file.
''' </summary>
Public Class cMoveFileAsync
    Inherits cAccVbClass


#Region "Members"
    Public Enum eTaskStatus
        TS_Detect
        TS_Copy
        TS_Delete
        TS_Ready
        TS_Error
    End Enum
    Private m_sSrcPath As String
    Private m_sDstPath As String
    ''' <summary>
    ''' Starts at TS_Detect and changes only in the completion events below.
    ''' </summary>
    Private m_TaskStatus As eTaskStatus = eTaskStatus.TS_Detect
    Private m_sError As String = ""
    Private WithEvents m_oMpfa As New cMultipointFileX
    Private m_bStatusChanged As Boolean
    ' Counts the no of copy tasks in process
    Private m_iCpyTasks As Integer
    Private m_iDelTasks As Integer
    ''' <summary>
    ''' Holds the last command issued, so an error text can name the step that came before it.
    ''' </summary>
    Private m_sLastMpfCmd As String = ""
#End Region


    Public Sub New(ByRef sSrcPath As String, ByRef sDstPath As String)
        MyBase.New()

        Me.m_sSrcPath = sSrcPath
        Me.m_sDstPath = sDstPath
        ' Count the no of Copy-Tasks in process
        Me.m_iCpyTasks = cMultipointFileX.fValidateMultipleFilePathCnt(Me.m_sDstPath)

        ' Initiate the movement of the file.
        ' In this version Multipoint-File-Copy tasks are created.
        ' For each Multipoint-File-Copy task an event is created after completion and
        ' the m_oMpfa_evMpfaCopy is invoked.
        ' The corresponding Delete-Task that starts after the delete of the source file
        ' returns any exception in m_oMpfa_evMpfaDelete.
        Me.m_sLastMpfCmd = "cMoveFileAsync.MPFA.CopyFile(" & Me.m_sSrcPath & ", " & Me.m_sDstPath & ")"
        ' m_iCpyTasks and m_sLastMpfCmd are set before this call because the copy events read
        ' both.
        Me.m_oMpfa.CopyFile(Me.m_sSrcPath, Me.m_sDstPath)
    End Sub

    ''' <summary>
    ''' Releases the multipoint copier together with this object.
    ''' </summary>
    Private Sub cMoveFileAsync_evDispose() Handles Me.evDispose
        ' Dispose the object variables and call Me.DisposeObj for every object
        AccVbLib.cObjectMgr.DisposeObj(Me.m_oMpfa)

    End Sub

    Public Overrides Function ToString() As String
        ' Example: "C:\In\a.txt->D:\Out=TS_Ready " ends with a space when m_sError is empty.
        ToString = Me.m_sSrcPath & "->" & Me.m_sDstPath & "=" & Me.m_TaskStatus.ToString & " " & Me.m_sError
    End Function

    Public ReadOnly Property TaskStatus As eTaskStatus
        Get
            TaskStatus = Me.m_TaskStatus
        End Get
    End Property

    ''' <summary>
    ''' Set to True on every status change here and never reset here. The reader clears it after
    ''' handling the change.
    ''' </summary>
    Public Property StatusChanged As Boolean
        Get
            StatusChanged = Me.m_bStatusChanged
        End Get
        Set(value As Boolean)
            Me.m_bStatusChanged = value
        End Set
    End Property

    Private Sub m_oMpfa_evMpfaCopy(sFilePathSrc As String, sFilePathDst As String, lEno As Integer, sErrMsg As String, sUsrData As String) Handles m_oMpfa.evMpfaCopy
        ' Events that arrive while the application is not running are ignored, so they are neither
        ' counted nor acted on.
        If AccVb_AppStatus = APPSTATUS.RUNNING Then
            ' Count #####################################################
            frmSystemMonitor.FilesCopied(Me, 1)
            If lEno = 0 Then
                ' Copy of file completed without errors 
                Me.m_iCpyTasks -= 1
                ' The source is deleted only after the last destination has reported. Example:
                ' with three destinations the counter goes 3, 2, 1, 0, and the delete starts on
                ' the third successful copy. After a failed copy no delete starts.
                If Me.m_iCpyTasks < 1 AndAlso Me.m_TaskStatus <> eTaskStatus.TS_Error Then
                    ' All copy tasks completed successfully.
                    Me.m_TaskStatus = eTaskStatus.TS_Delete
                    Me.m_bStatusChanged = True
                    ' Start the delete after all copy tasks have been completed successfully
                    Me.m_sLastMpfCmd = "cMoveFileAsync.MPFA.DeleteFile(" & Me.m_sSrcPath & ", eno=" & lEno & ")"
                    Me.m_oMpfa.DeleteFile(Me.m_sSrcPath)
                End If
            Else
                ' Copy of file failed 
                ' - Log the error
                ' - Keep the file in the source path, so the next file sync moves it again
                Me.m_iCpyTasks -= 1
                Me.m_sError = sErrMsg & "@" & Me.m_TaskStatus.ToString & " after " & m_sLastMpfCmd
                LogMgr.LogMsg(Me, "Error " & lEno & " in MpfaCopy(" & sFilePathSrc & " -> " & sFilePathDst & ") = " & Me.m_sError, cLogMgr.eLogMsgType.Errors)
                Me.m_TaskStatus = eTaskStatus.TS_Error
                Me.m_bStatusChanged = True
            End If
            If Me.m_iCpyTasks < 1 AndAlso Me.m_TaskStatus = eTaskStatus.TS_Error Then
                ' The last copy event after a failed copy ends the move without a delete.
                Me.m_TaskStatus = eTaskStatus.TS_Ready
                Me.Dispose()
            End If

        End If

    End Sub


    ''' <summary>
    ''' This is the last event of a move whose copies succeeded. The object disposes itself at the
    ''' end whether the delete succeeded or failed.
    ''' </summary>
    Private Sub m_oMpfa_evMpfaDelete(sFilePath As String, lEno As Integer, sErrMsg As String, sUsrData As String) Handles m_oMpfa.evMpfaDelete
        If AccVb_AppStatus = APPSTATUS.RUNNING Then
            ' Count #####################################################
            frmSystemMonitor.FilesDeleted(Me, 1)
            If lEno = 0 Then
                ' Delete of file completed without errors 
                ' =======================================
                ' Flag that the file-move has been completed.
                Me.m_TaskStatus = eTaskStatus.TS_Ready
                Me.m_bStatusChanged = True
            Else
                ' Delete of file failed 
                ' =====================
                Me.m_sError = sErrMsg & "@" & Me.m_TaskStatus.ToString & " after " & m_sLastMpfCmd
                LogMgr.LogMsg(Me, "Error " & lEno & " in MpfaDelete(" & sFilePath & ") = " & Me.m_sError, cLogMgr.eLogMsgType.Errors)
                Me.m_TaskStatus = eTaskStatus.TS_Error
                ' Flag that the file-move has been completed.
                Me.m_TaskStatus = eTaskStatus.TS_Ready
                Me.m_bStatusChanged = True

            End If
            ' Dispose the asynchronous processing with the completion of the delete.
            Me.Dispose()
        End If

    End Sub

End Class
