' Keeps two sets of folders in step. Files that appear under the source paths are moved to
' matching subfolders of the destination paths, and folders created under the destination paths
' are recreated under the source paths. Timer1_Tick drives the work: it rebuilds the cDirWatch
' watchers when a path text changes or a reconnect is asked for, removes finished move tasks from
' lbFilesToMove, and starts a full sync once its scheduled second has passed. A watcher's
' evWatchStarted starts the first full sync, each sync's evReady schedules the next one, and
' single file events queue cMoveFileAsync tasks in the list box. Library messages are shown and
' logged, and serious ones are also written as alarm files to the status folder.
Imports System.IO
Imports AccVbLib
Imports AccVbLib.AccVbLib
Imports AccVbLib.DateAndTimeLib
Imports AccVbLib.ctlLed.LEDSTATUS
Imports AccVbLib.Win32
Imports GaldeLia

Public Class frmMain
	''' <summary>
	''' Seconds added to DAT_GetCurrentSecond in the evReady handlers, so a finished sync runs again
	''' one minute later.
	''' </summary>
	Const cnstSyncInterval As Long = 60

	Private WithEvents m_oDirWatchSrc As cDirWatch
	Private WithEvents m_oDirWatchDst As cDirWatch
	Private WithEvents m_oMoveMulFileAsync As cMoveMulFileAsync
	Private WithEvents m_oCopyMulDirStrucAsync As cCopyMulDirStrucAsync
	Private WithEvents m_oPopupMsg As frmPopupMsg

	''' <summary>
	''' Second at which Timer1_Tick starts the next full sync; 0 means none is scheduled, which
	''' keeps a running sync from being started twice.
	''' </summary>
	Private m_i64NextFileSync As Long = 0
	Private m_i64NextDirSync As Long = 0
	''' <summary>
	''' Set by the Reconnect button or by auto-reconnect and consumed by the next Timer1_Tick, which
	''' then forces both watchers to be rebuilt.
	''' </summary>
	Private m_bReconnect As Boolean = False
	Private m_iRoutineCallIntervallSec As Integer = 60

	''' <summary>
	''' Indexes into LedArray; the timer reads these LEDs to clear messages and to detect lost
	''' paths.
	''' </summary>
	Private Enum STATUSLEDS
		STATUSLED_SRC_PATH
		STATUSLED_DST_PATH
		STATUSLED_FILE_SYNC
		STATUSLED_DIR_SYNC
	End Enum

	Private Sub Main_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		AccVbLib.AccVb_SilentMode = True
		AddHandler LogMgr.evWriteLogFile, AddressOf LogHandler
		AddHandler AccVbLib.AccVbLib.evMsg, AddressOf MessageHandler
		AddHandler AccVbLib.AccVbLib.evTerminate, AddressOf TerminateHandler
		LedArray.SetLedCaption(STATUSLEDS.STATUSLED_SRC_PATH, "Source Path")
		LedArray.SetLedCaption(STATUSLEDS.STATUSLED_DST_PATH, "Destination Path")
		LedArray.SetLedCaption(STATUSLEDS.STATUSLED_FILE_SYNC, "File Sync")
		LedArray.SetLedCaption(STATUSLEDS.STATUSLED_DIR_SYNC, "Directory Sync")

		LogMgr.InitLogMgr(Nothing, frmLogWin.clbLogSelection, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		AccVbLib.AccVb_SetListboxCheckboxes(
		 frmLogWin.clbLogSelection, New Integer() {0, 2, 3, 4, 5, 6, 1, 13, 7, 17})

		LogMgr.SetLogPathes("log\" & AccVbLib.AccVb_GetAppName() & "_" & System.Environment.MachineName, "", "")
		AccVbLib.AccVb_Init("", "0", "de-DE", False, ",", Nothing)
		GaldeLia.cMultipointFileX.MPF_Init("", False, 20UI)

		' Assigning the path texts raises tbSrcPath_TextChanged, which unchecks the sync boxes, so
		' the checks below must come after these assignments.
		tbSrcPath.Text = AccVb_CmdLineArgs.GetItem(1)
		tbDstPath.Text = AccVb_CmdLineArgs.GetItem(2)
		tbTargetDirForStatusMsgFiles.Text = AccVb_CmdLineArgs.GetItem(3)
		' Dies ist die eigentliche Versionsnummer:
		Me.Text = " " & AccVbLib.AccVb_GetAppName() &
			" " & Me.ProductVersion.ToString() & " x" &
			If(AccVb_GetAppBits = 64, "64", "86") &
			" - synchronisiert Verzeichnisse in Echtzeit"
		' Diese Fkt. muss vor LogMgr.LogMsg aufgerufen werden, sonst wird ja im
		' Verzeichnis .\logs geloggt:
		AccVb_AppIsRunning()
		' Only when both a source and a destination argument were given does the program start
		' syncing and auto-reconnecting without user action.
		If Len(tbSrcPath.Text) AndAlso Len(tbDstPath.Text) Then
			chbMoveFiles.Checked = True
			chbSyncDirs.Checked = True
			chbAutoReconnect.Checked = True
		End If
		' The monitor form is shown once and hidden at once; its rtb text is later added to the
		' log entry that Timer1_Tick writes each minute.
		AccVb_Display(frmSystemMonitor, False, 0, 0, False)
		frmSystemMonitor.Hide()
	End Sub

	Private Sub MessageHandler(ByVal sender As Object, ByRef e As AccVbLib.AccVbLib.MsgEventArgs)
		Dim sMsg As String = AccVbLib.AccVb_GetMsgLevelTxt(e.eMsgLevel) &
		 " from module '" & e.sModule & "'"

		' The clock part is the eight characters starting at index 11 of the display timestamp,
		' the same slice that Timer1_Tick shows in labClock.
		tbMsg.Text = DAT_GetCurrentTimeInDisplayFormat().Substring(11, 8) &
		 " " & sMsg & vbCrLf & e.sMsg & vbCrLf & e.sAction

		' Marking the message as processed is how this handler reports through the ByRef argument
		' that it has dealt with the message.
		e.bProcessed = True
		Select Case e.eMsgLevel
			Case MSGLEVEL.MSGLEVEL_ERR, MSGLEVEL.MSGLEVEL_ERRNORETRY
				LogMgr.LogMsg(Me, sMsg & vbCrLf & e.sMsg & vbCrLf & e.sAction, cLogMgr.eLogMsgType.Errors)
			Case MSGLEVEL.MSGLEVEL_WARNING, MSGLEVEL.MSGLEVEL_WARNINGNORETRY
				LogMgr.LogMsg(Me, sMsg & vbCrLf & e.sMsg & vbCrLf & e.sAction, cLogMgr.eLogMsgType.Warnings)
			Case Else ' Information, Auskunft
				LogMgr.LogMsg(Me, sMsg & vbCrLf & e.sMsg & vbCrLf & e.sAction, cLogMgr.eLogMsgType.Info)
		End Select
		' Plain warnings are only logged, while no-retry warnings and all errors also create an
		' alarm file in the status-message folder.
		Select Case e.eMsgLevel
			Case MSGLEVEL.MSGLEVEL_WARNINGNORETRY,
			 MSGLEVEL.MSGLEVEL_ERR, MSGLEVEL.MSGLEVEL_ERRNORETRY ' Fehlfunktion
				AccVb_CreateAlarmFile(tbTargetDirForStatusMsgFiles.Text,
				 sMsg & ": " & e.sMsg & ", " & e.sAction)
		End Select
	End Sub

	Private Sub LogHandler(ByRef sLogEntry As String,
	                       ByRef sLogFilePathName As String,
	                       ByRef bProcessed As Boolean,
	                       ByRef bSuccess As Boolean)
	End Sub

	Private Sub frmMain_FormClosing(sender As Object,
												e As FormClosingEventArgs
												) Handles Me.FormClosing
		' During an unload that is already under way the confirmation is skipped, so
		' TerminateHandler's Me.Close is not blocked by a dialog.
		If AccVb_AppStatus() = APPSTATUS.APPSTATUS_FORM_UNLOAD Then Exit Sub
		Dim sMsg As String =
			"Wollen Sie " & Application.ProductName &
			" wirklich beenden?" & vbCr &
			"Dann werden die Dateien nicht mehr synchronisiert!"
		' Both No and Cancel keep the form open; only Yes lets it close.
		If MsgBox(sMsg, MsgBoxStyle.YesNoCancel) <> vbYes Then
			LogMgr.LogMsg(Me,
			"User has cancelled '" & Replace(sMsg, vbCr, "  ") & "'",
			6)
			e.Cancel = True
			Exit Sub
		End If
		LogMgr.LogMsg(Me,
			"User has confirmed '" & Replace(sMsg, vbCr, "  ") & "'",
			6)
	End Sub

	Private Sub Main_FormClosed(sender As Object,
	 e As FormClosedEventArgs) Handles MyBase.FormClosed
		If AccVb_AppStatus() <> APPSTATUS.APPSTATUS_FORM_UNLOAD Then
			LogMgr.LogMsg(Me, "Main_FormClosed " &
				Application.ProductName, cLogMgr.eLogMsgType.FlowTracking)
		End If
		' TerminateHandler, registered for evTerminate at load, performs the final shutdown.
		AccVb_Terminate("Main form closed")
	End Sub

	Private Sub TerminateHandler(ByVal sCause As String)
		LogMgr.LogMsg(Me, "Terminating " & Application.ProductName & " cause " & sCause, cLogMgr.eLogMsgType.FlowTracking)
		Call GaldeLia.cMultipointFileX.MPF_Shutdown()
		frmLogWin.Close()
		Me.Close()
		End ' forced. Da sonst nicht gauz verschwindet.
	End Sub

	Private Sub cbShowHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbShowHelp.Click
		' The popup is kept in m_oPopupMsg so that a click on its link reaches
		' m_oPopupMsg_evLinkClicked.
		m_oPopupMsg = AccVb_TextDisplay(
			"Start with command line arguments:" & vbLf & vbLf &
			Application.ExecutablePath &
			" SourcePath,DestinationPath" & vbLf & vbLf &
			AccVb_GetAppName() & " accepts multiple pathes, each separated by |" & vbLf & vbLf &
			"--> https://docs.example/FileMover.pdf" & vbLf & vbLf &
			My.Application.Info.Copyright,
			AccVb_GetAppName() & " " & Application.ProductVersion.ToString(),
			-30, -80, 300, 200, True, 0)
	End Sub

	Private Sub cbShowLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbShowLog.Click
		AccVbLib.AccVb_Display(frmLogWin, True, -50, -10, False)
	End Sub

	Private Sub cbShowSystemMonitor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbShowSystemMonitor.Click
		AccVbLib.AccVb_Display(frmSystemMonitor, True, -30, -80, False)
	End Sub

	Private Sub cbObjMgr_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbObjMgr.Click
		AccVbLib.AccVb_Display(AccVbLib.ObjectMgr, True, -50, -10, False)
	End Sub

	Private Sub cbShowPendingObjects_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbShowPendingObjects.Click
		AccVbLib.AccVb_Display(AccVbLib.PendingObjects, True, -50, -10, False)
	End Sub

	Private Sub cbReconnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbReconnect.Click
		LogMgr.LogMsg(Me, "User clicked button 'Reconnect'", 6)
		m_bReconnect = True
		' The yellow colour marks a pending reconnect until Timer1_Tick consumes the flag and
		' restores the normal colour.
		cbReconnect.BackColor = Drawing.Color.Yellow
	End Sub

	Private Sub m_oPopupMsg_evLinkClicked(ByVal sender As Object,
	 ByVal e As System.Windows.Forms.LinkClickedEventArgs) Handles m_oPopupMsg.evLinkClicked
		System.Diagnostics.Process.Start("IExplore.exe", e.LinkText)
	End Sub

	Private Sub DragOverHandler(sender As Object,
		e As DragEventArgs
		) Handles tbSrcPath.DragOver, tbDstPath.DragOver
		' Without allowing a drop effect here, DragDrop would not be raised for the path boxes.
		e.Effect = DragDropEffects.All
	End Sub

	Private Sub tbSrcPath_DragDropHandler(sender As Object,
		e As DragEventArgs
		) Handles tbSrcPath.DragDrop, tbDstPath.DragDrop
		Dim oTB As TextBox
		oTB = TryCast(sender, TextBox)
		If oTB IsNot Nothing Then
			oTB.Text = AccVbLib.AccVb_GetMultipleFilePathFromDroppedData(e.Data)
		End If
	End Sub

	Private Sub tbSrcPath_TextChanged(
	 sender As Object, e As EventArgs) Handles tbSrcPath.TextChanged
		' Any edit of the source path stops both syncs; on the next tick the watchers are
		' disposed, and the user must check the boxes again.
		chbMoveFiles.Checked = False
		chbSyncDirs.Checked = False
	End Sub

	Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
		' These hold the path text for which each watcher was last built. Clearing them makes the
		' comparisons below rebuild the watchers within the same tick.
		Static sLastSrcDirPath As String = ""
		Static sLastDstDirPath As String = ""
		Dim iCrntMin As Integer

		CreateRoutineCallFile()
		labClock.Text = DAT_GetCurrentTimeInDisplayFormat().Substring(11, 8)
		' The message box is cleared only while all four LEDs are green at once.
		If LedArray.Led(STATUSLEDS.STATUSLED_SRC_PATH).LedStat(False) = LEDSTATUS_GREEN AndAlso
				LedArray.Led(STATUSLEDS.STATUSLED_DST_PATH).LedStat(False) = LEDSTATUS_GREEN AndAlso
				LedArray.Led(STATUSLEDS.STATUSLED_FILE_SYNC).LedStat(False) = LEDSTATUS_GREEN AndAlso
				LedArray.Led(STATUSLEDS.STATUSLED_DIR_SYNC).LedStat(False) = LEDSTATUS_GREEN Then
			tbMsg.Text = ""
		End If
		If chbAutoReconnect.Checked Then
			If LedArray.Led(STATUSLEDS.STATUSLED_SRC_PATH).LedStat(False) = LEDSTATUS_DISCONNECTED OrElse
				 LedArray.Led(STATUSLEDS.STATUSLED_DST_PATH).LedStat(False) = LEDSTATUS_DISCONNECTED Then
				' Stromausfall aufgetreten oder Anmeldung neu kritisch:
				m_bReconnect = True
			End If
		End If
		If m_bReconnect Then
			m_bReconnect = False
			cbReconnect.BackColor = System.Drawing.SystemColors.ButtonFace
			LogMgr.LogMsg(Me, "Reconnect starts...", cLogMgr.eLogMsgType.FlowTracking)
			sLastSrcDirPath = ""
			sLastDstDirPath = ""
		End If
		Dim i As Integer
		' The loop walks backwards so that RemoveAt does not shift items that have not been
		' visited yet.
		For i = lbFilesToMove.Items.Count - 1 To 0 Step -1
			Dim oMFA As cMoveFileAsync = CType(lbFilesToMove.Items(i), cMoveFileAsync)
			If oMFA.TaskStatus = cMoveFileAsync.eTaskStatus.TS_Ready Then
				' erledigte Tasks können nun ohne Pruefung aus der Liste entfernt werden:
				lbFilesToMove.Items.RemoveAt(i)
			ElseIf oMFA.StatusChanged Then
				' Fehlgeschlagene Tasks sieht man nur nach Aenderung des Status:
				oMFA.StatusChanged = False
				' Writing the item back makes the list box redraw its text, so a changed status
				' becomes visible.
				lbFilesToMove.Items.Item(i) = oMFA
			End If
		Next
		If chbMoveFiles.Checked Then
			If sLastSrcDirPath <> tbSrcPath.Text Then
				sLastSrcDirPath = tbSrcPath.Text
				' Clearing the schedule stops periodic syncs until the new watcher raises
				' evWatchStarted and a sync finishes again.
				m_i64NextFileSync = Nothing
				cObjectMgr.DisposeObj(m_oDirWatchSrc)
				labSrc.Text = GaldeLia.cMultipointFileX.ValidateMultipleFilePath(
				 sLastSrcDirPath, "")
				If Len(labSrc.Text) Then
					' The source watcher reacts to file names and writes, because only files are
					' moved from the source.
					m_oDirWatchSrc = New cDirWatch(labSrc.Text, "*", True, False,
					 NotifyFilters.FileName Or NotifyFilters.LastWrite Or NotifyFilters.LastAccess)
					m_oDirWatchSrc.InitAutoTest("SrcPath", LedArray.Led(STATUSLEDS.STATUSLED_SRC_PATH), "")
				End If
			End If
			' A sync is started only when one is scheduled (non-zero) and its second has passed;
			' StartFileSync clears the schedule again.
			If m_i64NextFileSync AndAlso m_i64NextFileSync < DAT_GetCurrentSecond() Then
				StartFileSync()
			End If
		Else
			cObjectMgr.DisposeObj(m_oDirWatchSrc)
			sLastSrcDirPath = ""
		End If

		If chbSyncDirs.Checked Then
			If sLastDstDirPath <> tbDstPath.Text Then
				sLastDstDirPath = tbDstPath.Text
				m_i64NextDirSync = Nothing
				cObjectMgr.DisposeObj(m_oDirWatchDst)
				labDst.Text = GaldeLia.cMultipointFileX.ValidateMultipleFilePath(
				 sLastDstDirPath, "")
				If Len(labDst.Text) Then
					' The destination watcher reacts to directory names, because only folders are
					' copied back from the destination.
					m_oDirWatchDst = New cDirWatch(labDst.Text, "*", True, False,
					 NotifyFilters.DirectoryName Or NotifyFilters.LastWrite Or NotifyFilters.LastAccess)
					m_oDirWatchDst.InitAutoTest("DstPath", LedArray.Led(STATUSLEDS.STATUSLED_DST_PATH), "")
				End If
			End If
			If m_i64NextDirSync AndAlso m_i64NextDirSync < DAT_GetCurrentSecond() Then
				StartDirSync()
			End If
		Else
			cObjectMgr.DisposeObj(m_oDirWatchDst)
			sLastDstDirPath = ""
		End If


		' Starts at 0, so the first tick writes a memory log entry unless the current minute is 0;
		' after that, one entry is written per minute.
		Static iLastMinLogEntry As Integer = Nothing
		iCrntMin = Now.Minute
		If iLastMinLogEntry <> iCrntMin Then
			iLastMinLogEntry = iCrntMin
			Dim oMemStatEx As MEMORYSTATUSEX = Nothing
			' GlobalMemoryStatusEx requires dwLength to hold the size of the structure before the
			' call.
			oMemStatEx.dwLength = Len(oMemStatEx)
			GlobalMemoryStatusEx(oMemStatEx)
			' Integer division by 1048576 gives whole megabytes, for example 8589934592 bytes
			' become 8192 MB.
			Dim i64MemTotal As Int64 = oMemStatEx.ullTotalVirtual \ (1024 * 1024)
			Dim i64MemFree As Int64 = oMemStatEx.ullAvailVirtual \ (1024 * 1024)
			Dim i64PhysTotal As Int64 = oMemStatEx.ullTotalPhys \ (1024 * 1024)
			Dim i64PhysFree As Int64 = oMemStatEx.ullAvailPhys \ (1024 * 1024)
			Dim i64PageFileTotal As Int64 = oMemStatEx.ullTotalPageFile \ (1024 * 1024)
			Dim i64PageFileFree As Int64 = oMemStatEx.ullAvailPageFile \ (1024 * 1024)
			Dim iRamState As Integer = oMemStatEx.dwMemoryLoad

			Dim sQueueInfo As String = ""
			If Len(GaldeLia.MpfMgr.QueueInfo) Then
				sQueueInfo = "MPF QueueInfo:" & vbCrLf &
					Replace(GaldeLia.MpfMgr.QueueInfo, ";", vbCrLf)
				' The queue info is cut to ten lines so that the minute log entry stays short.
				sQueueInfo = AccVb_LimitLineCnt(sQueueInfo, 10, vbCrLf)
			End If

			LogMgr.LogMsg(Me,
				frmSystemMonitor.rtb.Text & vbCrLf &
				"RAM: MemoryLoad=" & iRamState & "%" & vbCrLf &
				"VirtAvail=" & i64MemFree & "MB" & vbCrLf &
				"VirtUsed=" & i64MemTotal - i64MemFree & "MB" & vbCrLf &
				"PhysAvail=" & i64PhysFree & "MB" & vbCrLf &
				"PhysUsed=" & i64PhysTotal - i64PhysFree & "MB" & vbCrLf &
				"PageAvail = " & i64PageFileFree & "MB" & vbCrLf &
				"PageUsed=" & i64PageFileTotal - i64PageFileFree & "MB" & vbCrLf &
				sQueueInfo, cLogMgr.eLogMsgType.FlowTracking)
		End If
	End Sub

	Private Sub m_oDirWatchSrc_evWatchStarted(ByVal sPathes As String, ByVal sErr As String) Handles m_oDirWatchSrc.evWatchStarted
		StartFileSync()
		' The auto test starts only after the watcher is running; it was tied to the source-path
		' LED when the watcher was built.
		m_oDirWatchSrc.StartAutoTest()
	End Sub

	Private Sub m_oMoveMulFileAsync_evReady(ByVal sender As cMoveMulFileAsync) Handles m_oMoveMulFileAsync.evReady
		' A source folder that could not be read shows its error instead of OK.
		labLastFileSync.Text = "LastFileSync: " & DAT_GetCurrentTimeInDisplayFormat() & If(Len(sender.ErrText), " " & sender.ErrText, " OK")
		LedArray.SetLedStat(STATUSLEDS.STATUSLED_FILE_SYNC, If(Len(sender.ErrText), LEDSTATUS_DISCONNECTED, LEDSTATUS_GREEN), False)
		m_i64NextFileSync = DAT_GetCurrentSecond() + cnstSyncInterval
	End Sub

	Private Sub m_oDirWatchSrc_evFileEvent(ByVal sPath As String, ByVal eFET As FileEventType) Handles m_oDirWatchSrc.evFileEvent
		LogMgr.LogMsg(Me, "SrcFileEvent(" & sPath & ") = " & eFET.ToString(), cLogMgr.eLogMsgType.FlowTracking)
		' A buffer overflow carries no usable path; missed files are picked up by the next
		' periodic full sync.
		If eFET = FileEventType.Error_BufferOverflow Then Exit Sub
		If Len(labDst.Text) = 0 Then Exit Sub

		Try
			' Folders are ignored here. If reading the attributes fails, for example because the
			' file has already gone, nothing is queued.
			If (File.GetAttributes(sPath) And FileAttributes.Directory).HasFlag(FileAttributes.Directory) Then
				Exit Sub
			End If
		Catch ex As Exception
			Exit Sub
		End Try

		Dim sSubPath As String = ""
		' The relative subfolder comes from the first source path the file lies under. For
		' example, with source C:\In and file C:\In\a\b.txt the directory C:\In\a becomes \a
		' before AccVb_AddBackslash is applied.
		For Each s As String In Split(labSrc.Text, "|")
			If Len(s) AndAlso sPath.StartsWith(s) Then
				sSubPath = Path.GetDirectoryName(sPath)
				' Math.Min keeps Substring in range when the directory is shorter than the prefix.
				' For example, prefix C:\In\ (6 characters) and directory C:\In (5 characters)
				' give an empty subpath.
				sSubPath = sSubPath.Substring(Math.Min(Len(s), Len(sSubPath)))
				AccVb_AddBackslash(sSubPath)
				Exit For
			End If
		Next
		Dim sDst As String = GaldeLia.cMultipointFileX.ValidateMultipleFilePath(labDst.Text, sSubPath & "*")
		LogMgr.LogMsg(Me, "MoveFileAsync(" & sPath & ", " & sDst & ") by frmMain.m_oDirWatchSrc_evFileEvent " & eFET.ToString(), cLogMgr.eLogMsgType.FlowTracking)

		Dim oMPA As New cMoveFileAsync(sPath, sDst)
		' The list box holds the move tasks; Timer1_Tick removes each one once it reports
		' TS_Ready.
		lbFilesToMove.Items.Add(oMPA)
	End Sub

	Private Sub m_oDirWatchSrc_evTestFileTimeOver() Handles m_oDirWatchSrc.evTestFileTimeOver
		LogMgr.LogMsg(Me, "m_oDirWatchSrc_evTestFileTimeOver", cLogMgr.eLogMsgType.Warnings)
	End Sub

	Private Sub m_oDirWatchDst_evWatchStarted(ByVal sPathes As String, ByVal sErr As String) Handles m_oDirWatchDst.evWatchStarted
		StartDirSync()
		m_oDirWatchDst.StartAutoTest()
	End Sub

	Private Sub m_oCopyMulDirStrucAsync_evReady(ByRef sender As cCopyMulDirStrucAsync) Handles m_oCopyMulDirStrucAsync.evReady
		' Unlike the file sync, this handler always reports OK and sets the LED to green.
		labLastDirSync.Text = "LastDirSync: " & DAT_GetCurrentTimeInDisplayFormat() & " OK"
		LedArray.SetLedStat(STATUSLEDS.STATUSLED_DIR_SYNC, LEDSTATUS_GREEN, False)
		m_i64NextDirSync = DAT_GetCurrentSecond() + cnstSyncInterval
	End Sub

	Private Sub m_oDirWatchDst_evFileEvent(ByVal sPath As String, ByVal eFET As FileEventType) Handles m_oDirWatchDst.evFileEvent
		LogMgr.LogMsg(Me, "DstFileEvent(" & sPath & ") = " & eFET.ToString(), cLogMgr.eLogMsgType.FlowTracking)
		' The trailing backslash makes Path.GetDirectoryName return the folder itself instead of
		' its parent. For example, C:\Dst\new\ gives C:\Dst\new, and with destination C:\Dst the
		' subpath becomes \new\.
		AccVbLib.AccVb_AddBackslash(sPath)
		Try
		If ((File.GetAttributes(sPath) And
		 FileAttributes.Directory).HasFlag(FileAttributes.Directory)) Then
			Dim sSubPath As String = ""
			For Each s As String In Split(labDst.Text, "|")
				If sPath.StartsWith(s) Then
					sSubPath = Path.GetDirectoryName(sPath)
					sSubPath = sSubPath.Substring(Len(s)) & "\"
					If Len(sSubPath) = 0 Then Exit For

					Dim oMPA As New cCreateMulDirAsync(
						GaldeLia.cMultipointFileX.ValidateMultipleFilePath(labSrc.Text, sSubPath))
					Exit For
				End If
			Next
		End If
		Catch ex As Exception

		End Try
	End Sub

	Private Sub m_oDirWatchDst_evTestFileTimeOver() Handles m_oDirWatchDst.evTestFileTimeOver
		LogMgr.LogMsg(Me, "m_oDirWatchDst_evTestFileTimeOver", cLogMgr.eLogMsgType.Warnings)
	End Sub

	Private Sub tbRoutineCallIntervalMin_TextChanged(
	 sender As Object, e As EventArgs) Handles tbRoutineCallIntervalMin.TextChanged
		' The text is in minutes and becomes seconds with a floor of 60; for example 5 gives 300,
		' and 0 gives 60.
		m_iRoutineCallIntervallSec = Math.Max(60, AccVb_String2Int32(tbRoutineCallIntervalMin.Text) * 60)
	End Sub

	Private Sub StartFileSync()
		LogMgr.LogMsg(Me, "StartFileSync '" & labSrc.Text & "' --> '" & labDst.Text & "'", cLogMgr.eLogMsgType.FlowTracking)
		m_i64NextFileSync = Nothing
		labLastFileSync.Text = "FileSync: busy..."
		LedArray.SetLedStat(STATUSLEDS.STATUSLED_FILE_SYNC, LEDSTATUS_YELLOW, False)
		' Any earlier sync object is disposed before the new one is created, so only one full file
		' sync is held at a time.
		cObjectMgr.DisposeObj(m_oMoveMulFileAsync)
		m_oMoveMulFileAsync = New cMoveMulFileAsync(labSrc.Text, labDst.Text)
	End Sub

	Private Sub StartDirSync()
		' The directory sync runs in the opposite direction, with the destination paths as the
		' origin and the source paths as the target.
		LogMgr.LogMsg(Me, "StartDirSync '" & labDst.Text & "' --> '" & labSrc.Text & "'", cLogMgr.eLogMsgType.FlowTracking)
		m_i64NextDirSync = Nothing
		labLastDirSync.Text = "DirSync: busy..."
		LedArray.SetLedStat(STATUSLEDS.STATUSLED_DIR_SYNC, LEDSTATUS_YELLOW, False)
		cObjectMgr.DisposeObj(m_oCopyMulDirStrucAsync)
		m_oCopyMulDirStrucAsync = New cCopyMulDirStrucAsync(labDst.Text, labSrc.Text)
	End Sub

	''' <summary>
	''' Called at the start of every Timer1_Tick. With the default 60 seconds, a file is due once
	''' Now.Ticks reaches the last write plus 600000000 ticks.
	''' </summary>
	Private Sub CreateRoutineCallFile()
		Static i64LastTicks As Long = 0
		Static iCrntRoutineCallIntervallSec As Integer = 0

		' A changed interval writes a file at once, and the first call always writes because
		' i64LastTicks starts at 0.
		If iCrntRoutineCallIntervallSec <> m_iRoutineCallIntervallSec OrElse
		 Now.Ticks >= i64LastTicks + TimeSpan.TicksPerSecond * m_iRoutineCallIntervallSec Then
			iCrntRoutineCallIntervallSec = m_iRoutineCallIntervallSec
			AccVb_CreateRoutineCallFile(
			 tbTargetDirForStatusMsgFiles.Text, "RoutineCall von " & Text, m_iRoutineCallIntervallSec)
			i64LastTicks = Now.Ticks
		End If
	End Sub

End Class
