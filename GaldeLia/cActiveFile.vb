' Keeps one byte buffer in step with one or more files listed in a '|'-separated path, doing all
' file I/O through a cMultipointFileX instance and watching each file with a FileSystemWatcher.
' Callers set FileContent, and the fast timer writes or deletes the pending content on every file
' and later retries failed writes. Watcher events and the slow timer schedule reads, whose results
' arrive in evMpfaRead. All per-file state lives in parallel arrays indexed like the path list,
' and each completion event is matched back to an index by a case-insensitive path comparison.
' Request and completion timestamps in UTC ticks let the object ignore echoes of its own writes
' and let AreAllWritesComplete report outstanding work.
Option Explicit On
Imports System.Runtime.CompilerServices
Imports System.Text
Imports AccVbLib

Public Class cActiveFile
  Inherits AccVbLib.cAccVbClass


#Region " Class members"
  ''' <summary>
  ''' All delays below are in DateTime ticks of 100 ns. A value of 0 here makes a changed file due
  ''' for reading on the next fast tick after the change event.
  ''' </summary>
  Private Const cnstReadAfterChangedDelay As Long = 0
  ''' <summary>
  ''' Upper bound of the random delay before re-reading after a sharing violation: 17000000 ticks
  ''' are 1.7 s.
  ''' </summary>
  Private Const cnstTryReadAgainAfterErrorDelay As Long = 17000000
  ''' <summary>
  ''' Upper bound of the random delay before a failed write or delete is retried: 52000000 ticks are
  ''' 5.2 s.
  ''' </summary>
  Private Const cnstTryWriteAgainAfterErrorDelay As Long = 52000000
  Private Const cnstMaxWriteRetries As Integer = 10
  ''' <summary>
  ''' One second. Watcher events and slow-timer reads within this window after the object's own
  ''' request are treated as echoes and skipped.
  ''' </summary>
  Private Const cnstWaitForEvents As Long = TimeSpan.TicksPerSecond

  ''' <summary>
  ''' User-data tag passed to ReadFile by ResetToTemplate. evMpfaRead uses it to route the
  ''' template's bytes into FileContent instead of the per-file bookkeeping.
  ''' </summary>
  Private Const cnstUserDataResetToTemplate As String = "ResetToTemplate"

  ' --- inputs ---
  Private ReadOnly m_bDisableWriteUntilFirstRead As Boolean
  Private ReadOnly m_bSyncFiles As Boolean
  Private ReadOnly m_bDeleteEmptyFiles As Boolean
  Private m_oEncryption As cEncryptOnDemand
  Private ReadOnly m_bErrorIfDoesntExist As Boolean
  Private m_sStatus As String = Nothing
  Private ReadOnly m_sTemplateFile As String
  Private ReadOnly m_sFilePath As String

  ' --- working fields ---
  Private m_abyFileContent(-1) As Byte
  ''' <summary>
  ''' Content set by a caller and not yet written. Nothing means no write is pending, and
  ''' TimerHandlerFast consumes it.
  ''' </summary>
  Private m_abyNewContent() As Byte = Nothing
  ''' <summary>
  ''' Ticks of the newest accepted file version. A read is taken as a change only if the file's last
  ''' write time is later than this value.
  ''' </summary>
  Private m_i64LastUpdate As Long = 0
  Private m_bTryToLoadFromTemplate As Boolean = False
  Private m_bFileContentValid As Boolean = False
  ''' <summary>
  ''' Time at which m_sFileWasChanged should be read. A value of 0 means no read is scheduled.
  ''' </summary>
  Private m_i64NextRead As Long = 0
  ''' <summary>
  ''' Only one changed path and one deleted path are held at a time; a later event overwrites an
  ''' earlier one, and the slow timer's polling covers the rest.
  ''' </summary>
  Private m_sFileWasChanged As String = Nothing
  Private m_sFileWasDeleted As String = Nothing
  Private m_bDisposePending As Boolean = False
  Private m_bFileContentChanged As Boolean = False

  ' --- arrays based ---
  Private m_iUbound As Integer = -1
  Private m_asPathes() As String
  Private m_asPathesLCase() As String
  Private m_afsw() As IO.FileSystemWatcher
  Private m_acfswa() As cCreateFileWatcherAsync
  Private m_abFileExists() As Boolean
  ''' <summary>
  ''' Last known decoded content of each file. It stays Nothing until that file is read or written,
  ''' and syncing skips files that are still Nothing.
  ''' </summary>
  Private m_aabyContent()() As Byte
  ''' <summary>
  ''' Content handed to the last write of each file. It becomes that file's known content only when
  ''' the write succeeds.
  ''' </summary>
  Private m_aabyContentToWrite()() As Byte
  Private m_aiReadErrCode() As Integer
  Private m_aiWriteErrCode() As Integer
  Private m_aiWriteRetries() As Integer
  Private m_ai64NextWriteRetry() As Long
  ''' <summary>
  ''' Request and completion stamps work in pairs: a request newer than its completion means the
  ''' operation is still outstanding.
  ''' </summary>
  Private m_ai64LastReadRequest() As Long
  Private m_ai64LastWriteRequest() As Long
  Private m_ai64LastDeleteRequest() As Long
  Private m_ai64LastWriteComplete() As Long
  Private m_ai64LastDeleteComplete() As Long
  Private WithEvents m_oMpf As cMultipointFileX
#End Region


#Region " Class events"
  Public Event evContentValid(sender As cActiveFile)
  Public Event evFileChanged(sender As cActiveFile)
  Public Event evReadError(sender As cActiveFile, iErr As Integer, sErr As String)
  Public Event evWriteError(sender As cActiveFile, iErr As Integer, sErr As String)
  Public Event evDeleteError(sender As cActiveFile, iErr As Integer, sErr As String)
#End Region


#Region " Constructor/destructor"
  ''' <summary>
  ''' Each file path is resolved to an absolute path, and paths that fail to resolve are dropped. If
  ''' none remains, no arrays, watchers or timer subscriptions are created and the instance does no
  ''' file work.
  ''' </summary>
  Public Sub New(sFilePath As String,
                 Optional sTemplateFile As String = "",
                 Optional bDisableWriteUntilFirstRead As Boolean = False,
                 Optional bSyncFiles As Boolean = False,
                 Optional bDeleteEmptyFiles As Boolean = False,
                 Optional sKey As String = Nothing,
                 Optional bForceEncryption As Boolean = False,
                 Optional bErrorIfDoesntExist As Boolean = False,
                 Optional em As cEncryptOnDemand.eEncryptionMethod = Nothing)

    m_bDisableWriteUntilFirstRead = bDisableWriteUntilFirstRead
    m_bSyncFiles = bSyncFiles
    m_bDeleteEmptyFiles = bDeleteEmptyFiles
    m_oEncryption = New cEncryptOnDemand(sKey, bForceEncryption, em)
    m_bErrorIfDoesntExist = bErrorIfDoesntExist
    m_sFilePath = sFilePath
    m_sTemplateFile = sTemplateFile

    InstanceName = Me.GetType.ToString + "[" + m_sFilePath + "]"

    m_oMpf = New cMultipointFileX

    Dim bPathNotAsAbsolute As Boolean = False
    ' Example: with current directory C:\w, "a.txt|C:\x\b.txt" becomes "C:\w\a.txt|C:\x\b.txt",
    ' because completion events report full paths that must match these entries.
    Dim sPathes() As String = Split(m_sFilePath, "|")
    For i = 0 To UBound(sPathes)
      Dim sPath As String = sPathes(i)
      Try
        Dim sAbsolutePath As String = IO.Path.GetFullPath(sPath)
        If sPath <> sAbsolutePath Then
          LogMsg(" Path spec '" + sPath + "' was completed to '" + sAbsolutePath + "'", cLogMgr.eLogMsgType.FlowTracking)
          sPathes(i) = sAbsolutePath
          bPathNotAsAbsolute = True
        End If
      Catch ex As Exception
        LogMsg(" Invalid path spec '" + sPath + "' can not be watched: " + ex.ToString, cLogMgr.eLogMsgType.Errors)
        sPathes(i) = ""
        bPathNotAsAbsolute = True
      End Try
    Next

    ' The path string is rebuilt only when some entry changed, and empty entries left by failed
    ' resolutions are skipped.
    If bPathNotAsAbsolute Then
      m_sFilePath = ""
      For Each sPath In sPathes
        If Len(sPath) Then
          If Len(m_sFilePath) Then m_sFilePath += "|"
          m_sFilePath += sPath
        End If
      Next
    End If

    If Len(m_sFilePath) Then
      m_asPathes = Split(m_sFilePath, "|")
      m_iUbound = UBound(m_asPathes)

      ' m_asPathes is sized by Split, so ReDimArrays sizes every other per-file array to the same
      ' upper bound.
      Call ReDimArrays(m_iUbound)

      For i = 0 To m_iUbound
        m_asPathesLCase(i) = LCase$(m_asPathes(i))
      Next

      ' Watchers are created asynchronously. The first read of each file starts in
      ' m_oacfswa_evReady once its watcher is ready.
      Call CreateMissingFileWatcherInstances()

      TimerMgr.Subscribe(Me, frmTimerMgr.TIMER_TYPE.AccVbLibFast, frmTimerMgr.eTimerEventsDependingOnAppStatus.tmrEvIndependentOfAppStatus)
      TimerMgr.Subscribe(Me, frmTimerMgr.TIMER_TYPE.TT_SLOW, frmTimerMgr.eTimerEventsDependingOnAppStatus.tmrEvIndependentOfAppStatus)
      ActiveFileMgr.Subscribe(Me)
    End If

  End Sub
  ''' <summary>
  ''' An instance without paths has no pending I/O and is disposed at once. Otherwise it is only
  ''' flagged: while the flag is set, every outgoing event is suppressed, and DisposePending exposes
  ''' the flag.
  ''' </summary>
  Public Sub MarkForDispose()
    If Len(m_sFilePath) Then
      m_bDisposePending = True
    Else
      Me.Dispose()
    End If
  End Sub
  ''' <summary>
  ''' On dispose, any write or delete still outstanding is only logged, not waited for. Then
  ''' watchers are unhooked and disposed and all per-file arrays are shrunk to empty.
  ''' </summary>
  Private Sub cActiveFile_evDispose() Handles Me.evDispose
    Dim sbMsg As New StringBuilder
    If Not AreAllWritesComplete(sbMsg) Then
      Dim sMsg As String = sbMsg.ToString
      ' Drops the final line break that AppendLine added after the last message.
      If Len(sMsg) > 1 Then sMsg = sMsg.Substring(0, sMsg.Length - 2)
      LogMsg(" Dispose " + sMsg, cLogMgr.eLogMsgType.Errors)
    End If
    TimerMgr.Unsubscribe(Me, 17)

    m_i64LastUpdate = 0
    m_bFileContentValid = False

    If Not m_afsw Is Nothing Then
      If m_afsw.Length Then
        For i = 0 To m_iUbound
          If Not m_afsw(i) Is Nothing Then
            RemoveHandler m_afsw(i).Changed, AddressOf m_afsw_Changed
            RemoveHandler m_afsw(i).Deleted, AddressOf m_afsw_Deleted
            m_afsw(i).EnableRaisingEvents = False
            m_afsw(i).Dispose()
          End If
          If Not m_acfswa(i) Is Nothing Then
            RemoveHandler m_acfswa(i).evReady, AddressOf m_oacfswa_evReady
            m_acfswa(i) = Nothing
          End If
        Next
      End If
    End If
    ' After this, m_asPathes has length 0, so any completion that still arrives is rejected by
    ' GetArrayIndexFromFilePath.
    m_iUbound = -1
    ReDim m_asPathes(m_iUbound)
    Call ReDimArrays(m_iUbound)

    cObjectMgr.DisposeObj(m_oEncryption)
    cObjectMgr.DisposeObj(m_oMpf)
  End Sub
#End Region


#Region " Class properties"
  Public Overrides Function ToString() As String
    ' Status string: '§' when encrypted, 'v' once content is valid else '?', '+' while disposal is
    ' pending, then the path and the status left by AreAllWritesComplete.
    Return If(IsEncrypted(), "§", "  ") + If(IsFileContentValid, "v", "?") + If(m_bDisposePending, "+", "  ") + " " + m_sFilePath + If(m_sStatus Is Nothing, "", ": " + m_sStatus)
  End Function
  Public ReadOnly Property FilePath As String
    Get
      Return m_sFilePath
    End Get
  End Property
  ''' <summary>
  ''' Reads return the pending content while one exists, so a caller sees its own assignment before
  ''' it is written.
  ''' </summary>
  Public Property FileContent As Byte()
    Get
      If Not m_abyNewContent Is Nothing Then
        Return m_abyNewContent
      Else
        Return m_abyFileContent
      End If
    End Get
    Set(ByVal Value As Byte())
      ' Compared with the pending content first, so setting the file's content back replaces a
      ' pending change.
      If Not AccVb_AreAllElementsEqual(FileContent, Value) Then
        ' This flag is only ever set here. evMpfaRead clears it before assigning to learn whether
        ' the assignment changed anything.
        m_bFileContentChanged = True
        If Value Is Nothing Then
          ' Nothing is stored as an empty array, which TimerHandlerFast writes as empty content
          ' or, with m_bDeleteEmptyFiles, turns into a delete.
          ReDim m_abyNewContent(-1)
        Else
          ' The value is cloned so that later changes to the caller's array cannot alter the
          ' queued content.
          m_abyNewContent = DirectCast(Value.Clone, Byte())
        End If
      End If
    End Set
  End Property
  Public ReadOnly Property IsFileContentValid As Boolean
    Get
      Return m_bFileContentValid
    End Get
  End Property
#End Region


#Region " Class methods"
  Public Function IsEncrypted() As Boolean
    If m_oEncryption Is Nothing Then Return False
    Return m_oEncryption.IsEncrypted
  End Function
  ''' <summary>
  ''' Replaces the encoder and returns whether the new one encrypts. The old encoder is disposed
  ''' first.
  ''' </summary>
  Public Function SetEncryption(Optional sKey As String = Nothing, Optional bForceEncryption As Boolean = False, Optional em As cEncryptOnDemand.eEncryptionMethod = Nothing) As Boolean
    cObjectMgr.DisposeObj(m_oEncryption)
    m_oEncryption = New cEncryptOnDemand(sKey, bForceEncryption, em)
    ' Queues the current content (a pending one first) again, so the next fast tick rewrites it
    ' with the new encryption.
    m_abyNewContent = DirectCast(FileContent.Clone, Byte())
    Return m_oEncryption.IsEncrypted
  End Function
  ''' <summary>
  ''' Only starts an asynchronous read of the template. When that read succeeds, evMpfaRead assigns
  ''' the template's bytes to FileContent, which queues a write to all files. Returns False when no
  ''' template is configured, and otherwise the result of ReadFile.
  ''' </summary>
  Public Function ResetToTemplate() As Boolean
    If Len(m_sTemplateFile) = 0 Then Return False
    Return m_oMpf.ReadFile(m_sTemplateFile, cnstUserDataResetToTemplate)
  End Function
  Public Sub DeleteFile()
    ' Passes the whole '|'-joined path string, the same form the fast timer uses for writes and
    ' deletes that cover all files.
    Call m_oMpf.DeleteFile(m_sFilePath, Me.GetType.ToString + ".DeleteFile")
  End Sub
  Friend ReadOnly Property DisposePending As Boolean
    Get
      Return m_bDisposePending
    End Get
  End Property
  ''' <summary>
  ''' Returns True before the arrays exist. As a side effect it updates m_sStatus for ToString.
  ''' Pending content counts as unfinished unless writes are disabled until the first read, because
  ''' the fast timer will discard it in that case. Without sbMsg the check stops at the first
  ''' outstanding file; with sbMsg it collects a line for every one.
  ''' </summary>
  Friend Function AreAllWritesComplete(Optional sbMsg As StringBuilder = Nothing) As Boolean
    If m_ai64LastWriteRequest Is Nothing Then Return True
    If m_ai64LastWriteComplete Is Nothing Then Return True
    If m_ai64LastDeleteRequest Is Nothing Then Return True
    If m_ai64LastDeleteComplete Is Nothing Then Return True

    Dim bAllWritesComplete As Boolean = True
    If m_abyNewContent Is Nothing Then
      m_sStatus = "OK"
    ElseIf m_bDisableWriteUntilFirstRead AndAlso Not m_bFileContentValid Then
      m_sStatus = "Write disabled until first read"
    Else
      m_sStatus = "New file content is waiting for write"
      If Not sbMsg Is Nothing Then sbMsg.AppendLine(m_sStatus)
      bAllWritesComplete = False
    End If
    If bAllWritesComplete Then
      For i = 0 To m_iUbound
        If m_ai64LastWriteRequest(i) > m_ai64LastWriteComplete(i) Then
          bAllWritesComplete = False
          m_sStatus = "Write pending for file '" + m_asPathes(i) + "'"
          If sbMsg Is Nothing Then Exit For
          sbMsg.AppendLine(m_sStatus)
        End If
        If m_ai64LastDeleteRequest(i) > m_ai64LastDeleteComplete(i) Then
          bAllWritesComplete = False
          m_sStatus = "Delete pending for file '" + m_asPathes(i) + "'"
          If sbMsg Is Nothing Then Exit For
          sbMsg.AppendLine(m_sStatus)
        End If
      Next
    End If
    Return bAllWritesComplete
  End Function
  ''' <summary>
  ''' Runs both timer handlers at once, outside their schedule: the fast one first, so pending
  ''' content is sent before the polling reads.
  ''' </summary>
  Friend Sub TriggerTimer()
    Call TimerHandlerFast()
    Call TimerHandlerSlow()
  End Sub
#End Region


#Region " Class event handler"
  Private Sub cActiveFile_evTimer(ByVal eTimerType As AccVbLib.frmTimerMgr.TIMER_TYPE, ByVal dblTimerValue As Double) Handles Me.evTimer
    Select Case eTimerType
      Case frmTimerMgr.TIMER_TYPE.AccVbLibFast
        Call TimerHandlerFast()
      Case frmTimerMgr.TIMER_TYPE.TT_SLOW
        Call TimerHandlerSlow()
    End Select
  End Sub
  ''' <summary>
  ''' The slot is found by the sender's position in m_acfswa. On success, the slot is marked with
  ''' -3, which AreAllReadsCompleted treats as an outstanding first read, and its read request is
  ''' stamped so the slow timer does not read the same file within one second.
  ''' </summary>
  Private Sub m_oacfswa_evReady(sender As Object, fsw As System.IO.FileSystemWatcher, sErr As String)
    Dim iIdx As Integer = Array.IndexOf(m_acfswa, sender)
    If sErr Is Nothing Then
      LogMsg(" Start watching", cLogMgr.eLogMsgType.FlowTracking)
      m_afsw(iIdx) = fsw
      AddHandler m_afsw(iIdx).Changed, AddressOf m_afsw_Changed
      AddHandler m_afsw(iIdx).Deleted, AddressOf m_afsw_Deleted
      m_aiReadErrCode(iIdx) = -3
      m_ai64LastReadRequest(iIdx) = Now.ToUniversalTime.Ticks
      Call m_oMpf.ReadFile(m_asPathes(iIdx), Me.GetType.ToString + ".StartWatch")
    Else
      LogMsg(" Can not watch cause " + sErr, cLogMgr.eLogMsgType.Errors)
    End If
    ' The creator is cleared whether or not it succeeded. After a failure m_afsw(i) stays Nothing,
    ' so the next slow tick's CreateMissingFileWatcherInstances tries again.
    RemoveHandler m_acfswa(iIdx).evReady, AddressOf m_oacfswa_evReady
    m_acfswa(iIdx) = Nothing
  End Sub
  Private Sub m_afsw_Changed(sender As Object, e As System.IO.FileSystemEventArgs)
    Dim sFilePath As String = e.FullPath
    Dim i As Integer = GetArrayIndexFromFilePath(sFilePath, "changed")
    If i = -1 Then Exit Sub
    ' Change events within one second of the object's own write request are taken as echoes of
    ' that write. Example: a write requested at T ignores events until T plus 10000000 ticks.
    If Now.ToUniversalTime.Ticks >= m_ai64LastWriteRequest(i) + cnstWaitForEvents Then
      ' Stamping the read request also keeps the slow timer from reading this file within the next
      ' second.
      m_ai64LastReadRequest(i) = Now.ToUniversalTime.Ticks
      m_i64NextRead = Now.ToUniversalTime.Ticks + cnstReadAfterChangedDelay
      m_sFileWasChanged = sFilePath
    End If
  End Sub
  ''' <summary>
  ''' Only records the deletion; TimerHandlerFast clears the content and propagates the delete.
  ''' Events within one second of the object's own delete request are ignored.
  ''' </summary>
  Private Sub m_afsw_Deleted(sender As Object, e As System.IO.FileSystemEventArgs)
    Dim sFilePath As String = e.FullPath
    Dim i As Integer = GetArrayIndexFromFilePath(sFilePath, "deleted")
    If i = -1 Then Exit Sub
    If Now.ToUniversalTime.Ticks >= m_ai64LastDeleteRequest(i) + cnstWaitForEvents Then
      m_ai64LastReadRequest(i) = Now.ToUniversalTime.Ticks
      m_sFileWasDeleted = sFilePath
    End If

  End Sub
  ''' <summary>
  ''' Fires after the template has been copied over the missing files. Reading the destination then
  ''' delivers the copied content through evMpfaRead, where m_bTryToLoadFromTemplate is still set.
  ''' </summary>
  Private Sub m_oMpf_evMpfaCopy(sFilePathSrc As String, sFilePathDst As String, lEno As Integer, sErrMsg As String, sUsrData As String) Handles m_oMpf.evMpfaCopy
    Call m_oMpf.ReadFile(sFilePathDst, Me.GetType.ToString + ".ReadFromTemplateFile")
  End Sub
  Private Sub m_oMpf_evMpfaRead(aby() As Byte, sFilePath As String, dtLastWriteTime As Date, lEno As Integer, sErrMsg As String, sUsrData As String) Handles m_oMpf.evMpfaRead
    ' The template read bypasses the per-file arrays because the template is not one of the
    ' watched paths. Setting FileContent queues the content for writing to all files.
    If sUsrData = cnstUserDataResetToTemplate Then
      If lEno = 0 Then
        m_bFileContentChanged = False
        FileContent = m_oEncryption.Decode(aby)
        If m_bFileContentChanged AndAlso Not m_bDisposePending Then RaiseEvent evFileChanged(Me)
      End If
      Exit Sub
    End If

    ' Unknown paths have already been reported by GetArrayIndexFromFilePath, so the handler only
    ' returns.
    Dim i As Integer = GetArrayIndexFromFilePath(sFilePath, "MpfaRead(" + sUsrData + ")" + sErrMsg)
    If i < 0 Then Exit Sub
    ' Storing the result first clears this slot's -3 marker before AreAllReadsCompleted is asked.
    m_aiReadErrCode(i) = lEno
    Dim bChanged As Boolean = False
    Dim bContentValid As Boolean = False
    ' Before the first valid content, a successful read makes the content valid. A failed read
    ' does so only once no file still awaits its first answer. Example: with two files, a 'not
    ' found' on the first while the second is still -3 leaves the content invalid; the second
    ' file's answer then validates it.
    If Not m_bFileContentValid Then
      If lEno = 0 Then
        bContentValid = True
      Else
        If AreAllReadsCompleted() Then
          bContentValid = True
          m_bFileContentValid = True
        End If
      End If
    End If
    Select Case lEno
      Case 0
        m_bTryToLoadFromTemplate = False
        m_abFileExists(i) = True
        ' When writes are held until the first read, content set before that read is discarded, so
        ' the file on disk wins.
        If m_bDisableWriteUntilFirstRead Then
          If bContentValid Then
            If Not m_abyNewContent Is Nothing Then
              LogMsg(" Write cache cleared cause first read occures", cLogMgr.eLogMsgType.FlowTracking)
              m_abyNewContent = Nothing
            End If
          End If
        End If
        m_aabyContent(i) = m_oEncryption.Decode(aby)

        Dim bFileWasChanged As Boolean = False
        ' Example: a write at T sets m_i64LastUpdate to T+1 s in TimerHandlerFast, so reading back
        ' a file stamped T+0.2 s is not accepted as a change. A missing last write time, the Date
        ' default, is logged and treated as a change made now.
        If m_i64LastUpdate < dtLastWriteTime.Ticks Then
          m_i64LastUpdate = dtLastWriteTime.Ticks
          bFileWasChanged = True
        ElseIf dtLastWriteTime = Nothing Then
          LogMsg(" no last write time found in read event of file '" + sFilePath + "'", cLogMgr.eLogMsgType.Errors)
          m_i64LastUpdate = Now.ToUniversalTime.Ticks
          bFileWasChanged = True
        End If

        If bFileWasChanged Then
          m_bFileContentValid = True
          If Not AccVb_AreAllElementsEqual(m_abyFileContent, m_aabyContent(i)) Then
            m_abyFileContent = DirectCast(m_aabyContent(i).Clone, Byte())
            LogMsg(" NewFileContent read from '" + sFilePath + "' from " + DateAndTimeLib.DAT_DateTimeToDisplayFormat(dtLastWriteTime) + " by " + sUsrData, cLogMgr.eLogMsgType.FlowTracking)
            bChanged = True
            ' With syncing, every other file whose content is known and differs is written with
            ' the raw bytes just read. Its decoded form is recorded as the content to write.
            If m_bSyncFiles Then
              For k = 0 To m_iUbound
                If k <> i AndAlso Not m_aabyContent(k) Is Nothing Then
                  If Not AccVb_AreAllElementsEqual(m_aabyContent(k), m_aabyContent(i)) Then
                    LogMsg(" Sync file '" + m_asPathes(k) + "' with new file content from '" + sFilePath + "'", cLogMgr.eLogMsgType.FlowTracking)
                    m_ai64LastWriteRequest(k) = Now.ToUniversalTime.Ticks
                    m_aabyContentToWrite(k) = DirectCast(m_aabyContent(i).Clone, Byte())
                    Call m_oMpf.WriteFile(m_asPathes(k), aby, Me.GetType.ToString + ".SyncFileContentFromNewFile")
                  End If
                End If
              Next
            End If
          End If

        ElseIf m_bSyncFiles Then
          ' An older version than the cache that also differs from it is overwritten from the
          ' cache, so stale copies catch up.
          If Not AccVb_AreAllElementsEqual(m_abyFileContent, m_aabyContent(i)) Then
            m_ai64LastWriteRequest(i) = Now.ToUniversalTime.Ticks
            m_aabyContentToWrite(i) = DirectCast(m_abyFileContent.Clone, Byte())
            Call m_oMpf.WriteFile(sFilePath, m_oEncryption.Encode(m_abyFileContent), Me.GetType.ToString + ".SyncFileContentFromCache")
          End If
        End If

      ' Code 2 is reported as a missing file and 3 as a missing directory. The read error is
      ' raised only when m_bErrorIfDoesntExist is set.
      Case 2, 3
        Dim sNoun As String
        If lEno = 2 Then sNoun = "File" Else sNoun = "Directory"
        If m_bErrorIfDoesntExist Then
          LogMsg(" Error " + CStr(lEno) + " when trying to read '" + sFilePath + "' by " + sUsrData + ": " + sErrMsg, cLogMgr.eLogMsgType.Errors)
          If Not m_bDisposePending Then RaiseEvent evReadError(Me, lEno, sNoun + " not found when trying to read '" + sFilePath + "' at " + sUsrData)
        End If

        ' The template is copied only on the read that first validates the content. The flag
        ' blocks a second copy if the read after the copy also finds nothing, and clearing
        ' m_bFileContentValid holds back evContentValid until that read.
        If m_bTryToLoadFromTemplate Then
          m_bTryToLoadFromTemplate = False
        ElseIf bContentValid Then
          If Len(m_sTemplateFile) Then
            m_bTryToLoadFromTemplate = True
            m_bFileContentValid = False
            Call m_oMpf.CopyFile(m_sTemplateFile, m_sFilePath, Me.GetType.ToString + ".CloneFromTemplate", False)
          End If
        End If

        m_abFileExists(i) = False

        ' With syncing, a missing file is recreated from a non-empty cache.
        If m_bSyncFiles Then
          If m_abyFileContent.Length Then
            m_ai64LastWriteRequest(i) = Now.ToUniversalTime.Ticks
            m_aabyContentToWrite(i) = DirectCast(m_abyFileContent.Clone, Byte())
            Call m_oMpf.WriteFile(sFilePath, m_oEncryption.Encode(m_abyFileContent), Me.GetType.ToString + ".SyncEmpty" + sNoun + "FromCache")
          End If
        End If

      Case 32 ' "Sharing violation"
        ' The re-read goes through the fast timer's scheduled read after a random delay of 0 to
        ' 1.7 s, which spreads out retries.
        m_i64NextRead = Now.ToUniversalTime.Ticks + CInt(Rnd() * cnstTryReadAgainAfterErrorDelay)
        m_sFileWasChanged = sFilePath

      Case 53 ' "Network path was not found."
        LogMsg(" Error " + CStr(lEno) + " when trying to read '" + sFilePath + "' by " + sUsrData + ": " + sErrMsg, cLogMgr.eLogMsgType.Errors)
        If Not m_bDisposePending Then RaiseEvent evReadError(Me, lEno, "Network directory not avaliable when trying to read '" + sFilePath + "' at " + sUsrData)

      Case Else
        LogMsg(" Error " + CStr(lEno) + " when trying to read '" + sFilePath + "' by " + sUsrData + ": " + sErrMsg, cLogMgr.eLogMsgType.Errors)
        If Not m_bDisposePending Then RaiseEvent evReadError(Me, lEno, sErrMsg + " when trying to read '" + sFilePath + "' at " + sUsrData)

    End Select

    ' No event is raised while a template copy is pending. Validation takes precedence over
    ' change, so each read raises at most one event.
    If Not m_bTryToLoadFromTemplate Then
      If bContentValid Then
        If Not m_bDisposePending Then RaiseEvent evContentValid(Me)
      ElseIf bChanged Then
        If Not m_bDisposePending Then RaiseEvent evFileChanged(Me)
      End If
    End If

  End Sub
  Private Sub m_oMpf_evMpfaWrite(sFilePath As String, lEno As Integer, sErrMsg As String, sUsrData As String) Handles m_oMpf.evMpfaWrite
    Dim i As Integer = GetArrayIndexFromFilePath(sFilePath, "MpfaWrite(" + sUsrData + ")" + sErrMsg)
    If i < 0 Then Exit Sub

    ' The retry time is cleared and the completion stamped even on failure, so
    ' AreAllWritesComplete sees this write as finished while a retry waits.
    m_ai64NextWriteRetry(i) = Nothing
    m_aiWriteErrCode(i) = lEno
    m_ai64LastWriteComplete(i) = Now.ToUniversalTime.Ticks

    If lEno = 0 Then
      m_abFileExists(i) = True
      m_aiWriteRetries(i) = 0
      LogMsg(" Writing file '" + sFilePath + "' by " + sUsrData + " OK!", cLogMgr.eLogMsgType.FlowTracking)
      ' Only a successful write turns what was sent into the file's known content, which the sync
      ' comparisons use.
      m_aabyContent(i) = DirectCast(m_aabyContentToWrite(i).Clone, Byte())
    Else
      m_aiWriteRetries(i) += 1
      ' Example: failures 1 to 10 each schedule a retry 0 to 5.2 s later. The 11th exceeds
      ' cnstMaxWriteRetries, so the counter resets, no retry is scheduled and evWriteError is
      ' raised.
      If m_aiWriteRetries(i) <= cnstMaxWriteRetries Then
        m_ai64NextWriteRetry(i) = Now.ToUniversalTime.Ticks + Convert.ToInt64(Rnd() * cnstTryWriteAgainAfterErrorDelay)
      Else
        LogMsg(" Error " + CStr(lEno) + " after trying to write '" + sFilePath + "' " + CStr(m_aiWriteRetries(i)) + " times by " + sUsrData + ": " + sErrMsg, cLogMgr.eLogMsgType.Errors)
        m_ai64NextWriteRetry(i) = Nothing
        m_aiWriteRetries(i) = 0
        If Not m_bDisposePending Then RaiseEvent evWriteError(Me, lEno, sErrMsg + " when trying to write '" + sFilePath + "' at " + sUsrData)
      End If
    End If
  End Sub
  ''' <summary>
  ''' Shares the retry counter, error code and retry time with writes, so TimerHandlerFast decides
  ''' from the current content whether a retry deletes or writes.
  ''' </summary>
  Private Sub m_oMpf_evMpfaDelete(sFilePath As String, lEno As Integer, sErrMsg As String, sUsrData As String) Handles m_oMpf.evMpfaDelete
    Dim i As Integer = GetArrayIndexFromFilePath(sFilePath, "MpfaDelete(" + sUsrData + ")" + sErrMsg)
    If i < 0 Then Exit Sub

    m_ai64NextWriteRetry(i) = Nothing
    m_aiWriteErrCode(i) = lEno
    m_ai64LastDeleteComplete(i) = Now.ToUniversalTime.Ticks

    Select Case lEno
      Case 0
        LogMsg(": Delete file '" + sFilePath + "' by " + sUsrData + " OK!", cLogMgr.eLogMsgType.FlowTracking)
        Dim aby(-1) As Byte
        ' A successful delete records the file's known content as the decoded form of an empty
        ' array.
        m_aabyContent(i) = m_oEncryption.Decode(aby)
      Case 3 ' PathNotFound
        ' A missing path is an error only if the file was known to exist. Otherwise the error code
        ' is cleared so no retry happens.
        If m_abFileExists(i) Then
          LogMsg(": Error " + CStr(lEno) + " when trying to delete '" + sFilePath + "' by " + sUsrData + ": " + sErrMsg, cLogMgr.eLogMsgType.Errors)
          If Not m_bDisposePending Then RaiseEvent evDeleteError(Me, lEno, sErrMsg + " when trying to delete '" + sFilePath + "' at " + sUsrData)
        Else
          m_aiWriteErrCode(i) = 0
        End If
      Case Else
        m_aiWriteRetries(i) += 1
        If m_aiWriteRetries(i) <= cnstMaxWriteRetries Then
          m_ai64NextWriteRetry(i) = Now.ToUniversalTime.Ticks + Convert.ToInt64(Rnd() * cnstTryWriteAgainAfterErrorDelay)
        Else
          LogMsg(": Error " + CStr(lEno) + " when trying to delete '" + sFilePath + "' " + CStr(m_aiWriteRetries(i)) + " times by " + sUsrData + ": " + sErrMsg, cLogMgr.eLogMsgType.Errors)
          m_ai64NextWriteRetry(i) = Nothing
          m_aiWriteRetries(i) = 0
          If Not m_bDisposePending Then RaiseEvent evDeleteError(Me, lEno, sErrMsg + " when trying to delete '" + sFilePath + "' at " + sUsrData)
        End If
    End Select
  End Sub
#End Region


#Region " Helper methods"
  ''' <summary>
  ''' Sizes all per-file arrays except m_asPathes to upper bound i. An upper bound of -1 leaves them
  ''' empty.
  ''' </summary>
  Private Sub ReDimArrays(i As Integer)
    ReDim m_asPathesLCase(i)
    ReDim m_afsw(i)
    ReDim m_acfswa(i)
    ReDim m_abFileExists(i)
    ReDim m_aabyContent(i)
    ReDim m_aabyContentToWrite(i)
    ReDim m_aiReadErrCode(i)
    ReDim m_aiWriteRetries(i)
    ReDim m_aiWriteErrCode(i)
    ReDim m_ai64NextWriteRetry(i)
    ReDim m_ai64LastReadRequest(i)
    ReDim m_ai64LastWriteRequest(i)
    ReDim m_ai64LastDeleteRequest(i)
    ReDim m_ai64LastWriteComplete(i)
    ReDim m_ai64LastDeleteComplete(i)
  End Sub
  ''' <summary>
  ''' Starts an asynchronous creation for every slot that has neither a watcher nor a creation in
  ''' progress. File name changes, which include deletions, are watched only when empty files are
  ''' deleted.
  ''' </summary>
  Private Sub CreateMissingFileWatcherInstances()
    For i = 0 To m_iUbound
      If m_afsw(i) Is Nothing Then
        If m_acfswa(i) Is Nothing Then
          Dim sPath As String = m_asPathes(i)
          LogMsg(" CreateMissingFileWatcherInstance", cLogMgr.eLogMsgType.FlowTracking)
          Dim nf As IO.NotifyFilters = IO.NotifyFilters.LastWrite
          If m_bDeleteEmptyFiles Then nf = nf Or IO.NotifyFilters.FileName
          m_acfswa(i) = New cCreateFileWatcherAsync(IO.Path.GetDirectoryName(sPath), IO.Path.GetFileName(sPath), nf)
          AddHandler m_acfswa(i).evReady, AddressOf m_oacfswa_evReady
        End If
      End If
    Next
  End Sub
  ''' <summary>
  ''' The path is matched case-insensitively against the lowercase copies. Any mismatch is reported
  ''' as an application error and yields -1, which every caller treats as 'ignore this event'.
  ''' </summary>
  Private Function GetArrayIndexFromFilePath(sFilePath As String, sEventName As String) As Integer
    If m_asPathes Is Nothing Then
      AccVb_AppError("ActiveFile", Me.InstanceName + ": m_asPathes was Nothing in " + sEventName + " event from file '" + sFilePath + "'")
      Return -1
    End If

    If m_asPathes.Length = 0 Then
      AccVb_AppError("ActiveFile", Me.InstanceName + ": m_asPathes.Length was 0 in " + sEventName + " event from file '" + sFilePath + "'")
      Return -1
    End If

    Dim i As Integer = Array.IndexOf(m_asPathesLCase, LCase(sFilePath))
    If (i < 0) OrElse (i > m_iUbound) Then
      Dim os As New StringBuilder
      For Each s In m_asPathes
        os.AppendLine(s)
      Next
      AccVb_AppError("ActiveFile", Me.InstanceName + ": Invalid index " + CStr(i) + " in " + sEventName + " event from file '" + sFilePath + "'" + vbLf + "Filepath not found in following pathes:" + vbLf + os.ToString)
      Return -1
    Else
      Return i
    End If
  End Function
  ''' <summary>
  ''' Returns False while any slot still holds the -3 marker set when its watcher became ready. An
  ''' empty array gives True.
  ''' </summary>
  Private Function AreAllReadsCompleted() As Boolean
    For Each iErrCode In m_aiReadErrCode
      If iErrCode = -3 Then Return False
    Next
    Return True
  End Function
  ''' <summary>
  ''' Does at most one kind of work per tick, in priority order: write pending content, handle a
  ''' deletion, run a scheduled read, then retry failed writes and deletes. Each of the first three
  ''' exits the tick when it acts.
  ''' </summary>
  Private Sub TimerHandlerFast()
    If Not m_abyNewContent Is Nothing Then
      If m_bDisableWriteUntilFirstRead AndAlso Not m_bFileContentValid Then
        LogMsg(" Write new content was disabled before read", cLogMgr.eLogMsgType.FlowTracking)
        m_abyNewContent = Nothing
        Exit Sub
      End If

      m_abyFileContent = DirectCast(m_abyNewContent.Clone, Byte())
      m_abyNewContent = Nothing
      ' Setting the last update one second ahead makes the read-back of this write look older, so
      ' it is not taken as an outside change.
      m_i64LastUpdate = Now.ToUniversalTime.Ticks + cnstWaitForEvents
      m_bFileContentValid = True
      ' Pending deletion and change notices are dropped because the new content supersedes them.
      m_sFileWasDeleted = Nothing
      m_sFileWasChanged = Nothing
      m_i64NextRead = 0

      ' Empty content with m_bDeleteEmptyFiles deletes all files instead of writing them. Both
      ' branches stamp every file's request time and issue one call with the joined path.
      If m_bDeleteEmptyFiles AndAlso m_abyFileContent.Length = 0 Then
        For i = 0 To m_iUbound
          m_ai64LastDeleteRequest(i) = Now.ToUniversalTime.Ticks
        Next
        Call m_oMpf.DeleteFile(m_sFilePath, Me.GetType.ToString + ".DeleteEmptyFile")
      Else
        For i = 0 To m_iUbound
          m_ai64LastWriteRequest(i) = Now.ToUniversalTime.Ticks
          m_aabyContentToWrite(i) = DirectCast(m_abyFileContent.Clone, Byte())
        Next
        Call m_oMpf.WriteFile(m_sFilePath, m_oEncryption.Encode(m_abyFileContent), Me.GetType.ToString + ".WriteFileContent")
      End If
      Exit Sub
    End If

    ' A deleted file empties the cache and raises evFileChanged. With syncing, every other path,
    ' compared case-insensitively, is deleted as well.
    If Not m_sFileWasDeleted Is Nothing Then
      LogMsg(" File '" + m_sFileWasDeleted + "' was deleted", cLogMgr.eLogMsgType.FlowTracking)
      ReDim m_abyFileContent(-1)
      If Not m_bDisposePending Then RaiseEvent evFileChanged(Me)
      If m_bSyncFiles Then
        For i = 0 To m_iUbound
          If m_asPathesLCase(i) <> LCase(m_sFileWasDeleted) Then
            LogMsg(" Sync file '" + m_asPathes(i) + "' with new deleted file '" + m_sFileWasDeleted + "'", cLogMgr.eLogMsgType.FlowTracking)
            m_ai64LastDeleteRequest(i) = Now.ToUniversalTime.Ticks
            Call m_oMpf.DeleteFile(m_asPathes(i), Me.GetType.ToString + ".SyncFileDelete")
          End If
        Next
      End If
      m_sFileWasDeleted = Nothing

      Exit Sub
    End If

    ' The read runs only once its scheduled time has passed and a path was recorded, and clearing
    ' both allows the next event to schedule again.
    If m_i64NextRead Then
      If m_i64NextRead < Now.ToUniversalTime.Ticks Then
        If Not m_sFileWasChanged Is Nothing Then
          Call m_oMpf.ReadFile(m_sFileWasChanged, Me.GetType.ToString + ".FileWasChanged")
          m_sFileWasChanged = Nothing
          m_i64NextRead = 0
          Exit Sub
        End If
      End If
    End If

    ' A retry fires only for slots whose due time has passed and whose last result was an error.
    ' It deletes or writes according to the current cache, not the content that failed.
    For i = 0 To m_iUbound
      If m_ai64NextWriteRetry(i) Then
        If m_ai64NextWriteRetry(i) < Now.ToUniversalTime.Ticks Then
          If m_aiWriteErrCode(i) Then
            If m_bDeleteEmptyFiles AndAlso m_abyFileContent.Length = 0 Then
              m_ai64LastDeleteRequest(i) = Now.ToUniversalTime.Ticks
              Call m_oMpf.DeleteFile(m_asPathes(i), Me.GetType.ToString + ".RetryDelete[" + CStr(m_aiWriteRetries(i)) + "]")
            Else
              m_ai64LastWriteRequest(i) = Now.ToUniversalTime.Ticks
              m_aabyContentToWrite(i) = DirectCast(m_abyFileContent.Clone, Byte())
              Call m_oMpf.WriteFile(m_asPathes(i), m_oEncryption.Encode(m_abyFileContent), Me.GetType.ToString + ".RetryWrite[" + CStr(m_aiWriteRetries(i)) + "]")
            End If
          End If
        End If
      End If
    Next

  End Sub
  ''' <summary>
  ''' Polls each file unless a watcher event or another read request stamped it within the last
  ''' second, so content stays current even when watcher events are missed. It then retries watcher
  ''' creation for slots that lack one.
  ''' </summary>
  Private Sub TimerHandlerSlow()
    For i = 0 To m_iUbound
      If Now.ToUniversalTime.Ticks > m_ai64LastReadRequest(i) + cnstWaitForEvents Then
        Call m_oMpf.ReadFile(m_asPathes(i), Me.GetType.ToString + ".Timer")
      End If
    Next
    Call CreateMissingFileWatcherInstances()
  End Sub
  ''' <summary>
  ''' Prefixes each message with InstanceName, which is why every message text starts with a
  ''' separator.
  ''' </summary>
  Private Sub LogMsg(sMsg As String, Optional lmt As Integer = cLogMgr.eLogMsgType.FlowTracking)
    LogMgr.LogMsg(Me, Me.InstanceName + sMsg, lmt)
  End Sub

#End Region


End Class
