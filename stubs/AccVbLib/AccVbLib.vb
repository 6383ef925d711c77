' Stand-in for the maker's base library AccVbLib (not to be had): the module with the AccVb_
' members and the module-level objects that GaldeLia and FileMover call, each doing its real work.
Imports System.IO
Imports System.Text

Namespace AccVbLib

    Public Module AccVbLib

#Region "Module objects"
        Public TimerMgr As New frmTimerMgr
        Public LogMgr As New cLogMgr
        Public frmLogWin As New frmLogWindow
        Public ObjectMgr As New frmObjList("ObjectMgr")
        Public PendingObjects As New frmObjList("PendingObjects")
        Public AccVb_CmdLineArgs As New cCmdLineArgs
        Public AccVb_SilentMode As Boolean = False
        Public AccVb_Encoding As Encoding = Encoding.Default
        Public AccVb_BasePathLanguageFiles As String = AppDomain.CurrentDomain.BaseDirectory
#End Region

#Region "Enums and events"
        ''' <summary>
        ''' Message levels; the callers' several spellings are aliases of one value.
        ''' </summary>
        Public Enum MSGLEVEL
            MSGLEVEL_INFO = 0
            DEBUG_MSG = 0
            MSGLEVEL_WARNING = 1
            MSGLEVEL_WARNINGNORETRY = 2
            MSGLEVEL_ERR = 3
            ERROR_SYSTEM = 3
            MSGLEVEL_ERRNORETRY = 4
            MSGLEVEL_CRITICAL = 4
            CRITICAL_ERROR = 4
            MSGLEVEL_CUSTOM = &H100
        End Enum
        Public Const AccVb_ERROR As MSGLEVEL = MSGLEVEL.MSGLEVEL_ERR

        Public Enum MSG_ACCEPTSTAT
            OK = 0
            MSG_ACCEPTSTAT_OK = 0
            msgAbort = 1
            ACCEPTSTAT_AUTO = 2
        End Enum

        Public Enum APPSTATUS
            APPSTATUS_STARTING = 0
            RUNNING = 1
            APPSTATUS_FORM_UNLOAD = 2
            APPSTATUS_SHUTDOWN = 3
        End Enum

        ''' <summary>
        ''' Log types as numbers of cLogMgr.eLogMsgType.
        ''' </summary>
        Public Enum LOG_MSG_LEVEL
            ALWAYS = cLogMgr.eLogMsgType.Always
            ERR = cLogMgr.eLogMsgType.Errors
            FATAL = cLogMgr.eLogMsgType.Fatal
        End Enum

        Public Enum MODULECHECK
            MODULECHECK_SUCCESSFUL = 0
            MODULECHECK_FAILED = 1
        End Enum

        Public Class MsgEventArgs
            Public eMsgLevel As MSGLEVEL
            Public sModule As String
            Public sMsg As String
            Public sAction As String
            Public bProcessed As Boolean
        End Class

        Public Event evMsg(ByVal sender As Object, ByRef e As MsgEventArgs)
        Public Event evLanguage()
        Public Event evPrepareTerminate(ByVal looTerminators As List(Of Object), ByVal sCause As String)
        Public Event evTerminate(ByVal sCause As String)
#End Region

#Region "Application"
        Private m_eAppStatus As APPSTATUS = APPSTATUS.APPSTATUS_STARTING
        Private m_sAppFamily As String = ""
        Private m_sAppComponent As String = ""
        Private m_sLanguage As String = "de-DE"
        Private ReadOnly m_dtStart As Date = Now
        Private m_looTerminators As New List(Of Object)
        Private Const cnstTerminateTimeoutSec As Integer = 120

        ''' <summary>
        ''' Family and component name the application; the language selects the language files and
        ''' the decimal separator is used for number texts.
        ''' </summary>
        Public Sub AccVb_Init(ByVal sAppFamily As String, ByVal sAppComponent As String, ByVal sLanguage As String,
                              ByVal bDebug As Boolean, ByVal sDecimalSeparator As String, ByVal oSplash As Object)
            m_sAppFamily = If(Len(sAppFamily), sAppFamily, AccVb_GetAppName())
            m_sAppComponent = sAppComponent
            If Len(sLanguage) Then AccVb_LanguageSpecifier = sLanguage
        End Sub

        Public ReadOnly Property AccVb_AppFamily As String
            Get
                Return m_sAppFamily
            End Get
        End Property

        Public ReadOnly Property AccVb_AppComponent As String
            Get
                Return m_sAppComponent
            End Get
        End Property

        Public Property AccVb_LanguageSpecifier As String
            Get
                Return m_sLanguage
            End Get
            Set(value As String)
                If value = m_sLanguage Then Exit Property
                m_sLanguage = value
                RaiseEvent evLanguage()
            End Set
        End Property

        Public Function AccVb_GetAppName() As String
            Dim oAsm = Reflection.Assembly.GetEntryAssembly()
            If oAsm Is Nothing Then Return Process.GetCurrentProcess.ProcessName
            Return Path.GetFileNameWithoutExtension(oAsm.Location)
        End Function

        Public Function AccVb_GetAppBits() As Integer
            Return IntPtr.Size * 8
        End Function

        Public Sub AccVb_AppIsRunning()
            m_eAppStatus = APPSTATUS.RUNNING
        End Sub

        Public Function AccVb_AppStatus() As APPSTATUS
            Return m_eAppStatus
        End Function

        Friend ReadOnly Property StartTime As Date
            Get
                Return m_dtStart
            End Get
        End Property

        ''' <summary>
        ''' Collects the terminators through evPrepareTerminate, keeps the message loop running until
        ''' each has called AccVb_TerminateOk or the time limit passed, raises evTerminate and ends
        ''' the message loops.
        ''' </summary>
        Public Sub AccVb_Terminate(ByVal sCause As String)
            If m_eAppStatus >= APPSTATUS.APPSTATUS_FORM_UNLOAD Then Exit Sub
            m_eAppStatus = APPSTATUS.APPSTATUS_FORM_UNLOAD
            LogMgr.LogMsg("AccVbLib", "Terminate cause " & sCause, cLogMgr.eLogMsgType.Always)
            m_looTerminators = New List(Of Object)
            RaiseEvent evPrepareTerminate(m_looTerminators, sCause)
            Dim dtLimit As Date = Now.AddSeconds(cnstTerminateTimeoutSec)
            Do While m_looTerminators.Count > 0 AndAlso Now < dtLimit
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            Loop
            RaiseEvent evTerminate(sCause)
            m_eAppStatus = APPSTATUS.APPSTATUS_SHUTDOWN
            Application.Exit()
        End Sub

        Public Sub AccVb_TerminateOk(ByVal oTerminator As Object)
            m_looTerminators.Remove(oTerminator)
        End Sub
#End Region

#Region "Messages"
        ''' <summary>
        ''' Logs the message and raises evMsg; a message that no handler processed is shown in a
        ''' message box unless AccVb_SilentMode is set.
        ''' </summary>
        Public Function AccVb_Msg(ByVal sender As Object, ByVal eMsgLevel As MSGLEVEL, ByVal sModule As String, ByVal sMsg As String,
                                  Optional ByVal sAction As String = "", Optional ByVal oOwner As Object = Nothing,
                                  Optional ByVal sInfo As String = "", Optional ByVal sMsgId As String = "",
                                  Optional ByVal eAcceptStat As MSG_ACCEPTSTAT = MSG_ACCEPTSTAT.OK,
                                  Optional ByVal bLog As Boolean = True, Optional ByVal bShow As Boolean = True) As MSG_ACCEPTSTAT
            Dim e As New MsgEventArgs With {.eMsgLevel = eMsgLevel, .sModule = sModule, .sMsg = sMsg, .sAction = sAction}
            Dim iType As Integer = If(eMsgLevel >= MSGLEVEL.MSGLEVEL_ERR, cLogMgr.eLogMsgType.Errors,
                                   If(eMsgLevel >= MSGLEVEL.MSGLEVEL_WARNING, cLogMgr.eLogMsgType.Warnings, cLogMgr.eLogMsgType.Info))
            If bLog Then LogMgr.LogMsg(If(sender, sModule), AccVb_GetMsgLevelTxt(eMsgLevel) & " " & sModule & ": " & sMsg & " " & sAction & " " & sInfo & " " & sMsgId, iType)
            RaiseEvent evMsg(sender, e)
            If Not e.bProcessed AndAlso bShow AndAlso Not AccVb_SilentMode Then
                MsgBox(sMsg & vbLf & vbLf & sAction, If(iType = cLogMgr.eLogMsgType.Errors, MsgBoxStyle.Critical, MsgBoxStyle.Information), sModule)
            End If
            Return eAcceptStat
        End Function

        Public Sub AccVb_AppError(ByVal sModule As String, ByVal sMsg As String)
            AccVb_Msg(Nothing, MSGLEVEL.ERROR_SYSTEM, sModule, sMsg)
        End Sub

        Public Function AccVb_GetMsgLevelTxt(ByVal eMsgLevel As MSGLEVEL) As String
            Select Case eMsgLevel And Not MSGLEVEL.MSGLEVEL_CUSTOM
                Case MSGLEVEL.MSGLEVEL_ERRNORETRY : Return "Critical error"
                Case MSGLEVEL.MSGLEVEL_ERR : Return "Error"
                Case MSGLEVEL.MSGLEVEL_WARNINGNORETRY : Return "Warning without retry"
                Case MSGLEVEL.MSGLEVEL_WARNING : Return "Warning"
                Case Else : Return "Information"
            End Select
        End Function

        ''' <summary>
        ''' Shows the text in a popup whose links raise evLinkClicked.
        ''' </summary>
        Public Function AccVb_TextDisplay(ByVal sText As String, ByVal sTitle As String, ByVal iX As Integer, ByVal iY As Integer,
                                          ByVal iWidth As Integer, ByVal iHeight As Integer, ByVal bShow As Boolean, ByVal iTimeoutSec As Integer) As frmPopupMsg
            Dim frm As New frmPopupMsg With {.Text = sTitle, .Width = iWidth, .Height = iHeight}
            frm.rtb.Text = sText
            AccVb_Display(frm, bShow, iX, iY, False)
            Return frm
        End Function

        ''' <summary>
        ''' Places the form beside the mouse and shows it. With bShow False the form is only loaded
        ''' (its Load event runs) and stays hidden.
        ''' </summary>
        Public Sub AccVb_Display(ByVal frm As Form, ByVal bShow As Boolean, ByVal iX As Integer, ByVal iY As Integer, ByVal bModal As Boolean)
            If Not bShow Then
                frm.Opacity = 0
                frm.Show()
                frm.Hide()
                frm.Opacity = 1
                Exit Sub
            End If
            If bModal Then
                PlaceAtMouse(frm, iX, iY)
                frm.ShowDialog()
            Else
                AccVb_ShowAtMousePos(frm, iX, iY)
            End If
        End Sub

        Public Sub AccVb_ShowAtMousePos(ByVal frm As Form, ByVal iX As Integer, ByVal iY As Integer)
            PlaceAtMouse(frm, iX, iY)
            frm.Show()
            frm.Activate()
        End Sub

        Private Sub PlaceAtMouse(ByVal frm As Form, ByVal iX As Integer, ByVal iY As Integer)
            Dim rScreen As Rectangle = Screen.PrimaryScreen.WorkingArea
            frm.StartPosition = FormStartPosition.Manual
            frm.Left = Math.Max(rScreen.Left, Math.Min(Cursor.Position.X + iX, rScreen.Right - frm.Width))
            frm.Top = Math.Max(rScreen.Top, Math.Min(Cursor.Position.Y + iY, rScreen.Bottom - frm.Height))
        End Sub
#End Region

#Region "Text and numbers"
        ''' <summary>
        ''' Value of sName in a list like "a=1;b="x;y"": separators inside quotes do not split, and
        ''' surrounding quotes are removed. An absent name gives "".
        ''' </summary>
        Public Function AccVb_GetParam(ByVal sList As String, ByVal sName As String, ByVal sSeparator As String, ByVal sAssign As String) As String
            For Each sItem As String In SplitOutsideQuotes(sList, sSeparator)
                Dim iPos As Integer = InStr(sItem, sAssign)
                If iPos > 0 AndAlso String.Equals(Trim(Left(sItem, iPos - 1)), sName, StringComparison.OrdinalIgnoreCase) Then
                    Dim sValue As String = Mid(sItem, iPos + Len(sAssign))
                    If Len(sValue) > 1 AndAlso sValue.StartsWith("""") AndAlso sValue.EndsWith("""") Then sValue = sValue.Substring(1, sValue.Length - 2)
                    Return sValue
                End If
            Next
            Return ""
        End Function

        Friend Function SplitOutsideQuotes(ByVal sList As String, ByVal sSeparator As String) As List(Of String)
            Dim lsItems As New List(Of String)
            Dim sb As New StringBuilder
            Dim bQuoted As Boolean = False
            Dim i As Integer = 0
            sList = If(sList, "")
            Do While i < sList.Length
                If sList(i) = """"c Then bQuoted = Not bQuoted
                If Not bQuoted AndAlso String.CompareOrdinal(sList, i, sSeparator, 0, sSeparator.Length) = 0 Then
                    lsItems.Add(sb.ToString) : sb.Clear()
                    i += sSeparator.Length
                Else
                    sb.Append(sList(i)) : i += 1
                End If
            Loop
            lsItems.Add(sb.ToString)
            Return lsItems
        End Function

        ''' <summary>
        ''' Undoes the %XX escaping (two hex digits) that keeps a list inside one field.
        ''' </summary>
        Public Function AccVb_DeEscaping(ByVal s As String) As String
            Dim sb As New StringBuilder
            Dim i As Integer = 0
            Do While i < Len(s)
                If s(i) = "%"c AndAlso i + 3 <= s.Length Then
                    sb.Append(ChrW(Convert.ToInt32(s.Substring(i + 1, 2), 16))) : i += 3
                Else
                    sb.Append(s(i)) : i += 1
                End If
            Loop
            Return sb.ToString
        End Function

        Public Function AccVb_ConvertCStringToVBString(ByVal s As String) As String
            If s Is Nothing Then Return ""
            Dim iPos As Integer = s.IndexOf(vbNullChar)
            Return If(iPos < 0, s, s.Substring(0, iPos))
        End Function

        Public Function AccVb_SeparatedStringsCnt(ByVal s As String, Optional ByVal sSeparator As String = "|") As Integer
            If Len(s) = 0 Then Return 0
            Return Split(s, sSeparator).Length
        End Function

        ''' <summary>
        ''' Compares two arrays element by element; Nothing counts as empty.
        ''' </summary>
        Public Function AccVb_AreAllElementsEqual(ByVal a1 As Array, ByVal a2 As Array) As Boolean
            Dim iLen1 As Integer = If(a1 Is Nothing, 0, a1.Length)
            Dim iLen2 As Integer = If(a2 Is Nothing, 0, a2.Length)
            If iLen1 <> iLen2 Then Return False
            For i As Integer = 0 To iLen1 - 1
                If Not Equals(a1.GetValue(i), a2.GetValue(i)) Then Return False
            Next
            Return True
        End Function

        Public Function AccVb_LimitLineCnt(ByVal s As String, ByVal iMaxLines As Integer, ByVal sLineSeparator As String) As String
            Dim asLines() As String = Split(s, sLineSeparator)
            If asLines.Length <= iMaxLines Then Return s
            ReDim Preserve asLines(iMaxLines - 1)
            Return Join(asLines, sLineSeparator)
        End Function

        Public Function AccVb_Range(ByVal dblValue As Double, ByVal dblMin As Double, ByVal dblMax As Double) As Double
            Return Math.Max(dblMin, Math.Min(dblMax, dblValue))
        End Function

        Public Sub AccVb_RoundToXDecimalPlaces(ByRef sValue As String, ByVal iDecimalPlaces As Integer)
            sValue = CStr(Math.Round(AccVb_String2Double(sValue), iDecimalPlaces))
        End Sub

        ''' <summary>
        ''' A key that is not in sAllowedChars becomes Chr(0).
        ''' </summary>
        Public Sub AccVb_CheckKeyboardInput(ByRef cKey As Char, ByVal sAllowedChars As String)
            If InStr(sAllowedChars, cKey) = 0 Then cKey = Chr(0)
        End Sub

        Public Function AccVb_String2Double(ByVal s As String) As Double
            Dim dbl As Double
            s = Trim(If(s, "")).Replace(",", ".")
            If Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dbl) Then Return dbl
            Return 0
        End Function

        Public Function AccVb_String2Single(ByVal s As String) As Single
            Return CSng(AccVb_String2Double(s))
        End Function

        Public Function AccVb_String2Int64(ByVal s As String) As Int64
            Dim i64 As Int64
            If Int64.TryParse(Trim(If(s, "")), i64) Then Return i64
            Return CLng(Math.Max(Int64.MinValue, Math.Min(Int64.MaxValue, Math.Round(AccVb_String2Double(s)))))
        End Function

        Public Function AccVb_String2Int32(ByVal s As String) As Int32
            Return CInt(Math.Max(Int32.MinValue, Math.Min(Int32.MaxValue, AccVb_String2Int64(s))))
        End Function

        Public Function AccVb_String2Boolean(ByVal s As String) As Boolean
            Select Case LCase(Trim(If(s, "")))
                Case "true", "yes", "ja", "on", "wahr" : Return True
                Case Else : Return AccVb_String2Double(s) <> 0
            End Select
        End Function

        ''' <summary>
        ''' Looks for "sModule=version" in the version info and compares it with the minimum.
        ''' </summary>
        Public Function AccVb_CheckModuleVersion(ByVal sVersionInfo As String, ByVal sModule As String, ByVal sMinVersion As String,
                                                 ByVal bErrMsg As Boolean, ByVal bTerminate As Boolean, ByVal bLog As Boolean) As MODULECHECK
            Dim vFound As Version = Nothing
            Dim vMin As Version = Nothing
            If Version.TryParse(AccVb_GetParam(Replace(sVersionInfo, vbCrLf, vbLf), sModule, vbLf, "="), vFound) AndAlso
               Version.TryParse(sMinVersion, vMin) AndAlso vFound >= vMin Then Return MODULECHECK.MODULECHECK_SUCCESSFUL
            Dim sMsg As String = sModule & " has version '" & If(vFound?.ToString, "?") & "', but at least " & sMinVersion & " is needed"
            If bLog Then LogMgr.LogMsg("AccVbLib", sMsg, cLogMgr.eLogMsgType.Errors)
            If bErrMsg Then AccVb_AppError("CheckModuleVersion", sMsg)
            If bTerminate Then AccVb_Terminate(sMsg)
            Return MODULECHECK.MODULECHECK_FAILED
        End Function

        Public Sub AccVb_SetListboxCheckboxes(ByVal clb As CheckedListBox, ByVal aiChecked() As Integer)
            For i As Integer = 0 To clb.Items.Count - 1
                clb.SetItemChecked(i, Array.IndexOf(aiChecked, i) >= 0)
            Next
        End Sub
#End Region

#Region "Files"
        Public Sub AccVb_AddBackslash(ByRef sPath As String)
            If Not If(sPath, "").EndsWith("\") Then sPath &= "\"
        End Sub

        ''' <summary>
        ''' Resolves "..\" parts: "C:\a\b\..\c\" gives "C:\a\c\".
        ''' </summary>
        Public Sub AccVb_CutDoubleDotDirs(ByRef sPath As String)
            Dim lsParts As New List(Of String)
            For Each sPart As String In Split(sPath, "\")
                If sPart = ".." AndAlso lsParts.Count > 1 Then
                    lsParts.RemoveAt(lsParts.Count - 1)
                Else
                    lsParts.Add(sPart)
                End If
            Next
            sPath = Join(lsParts.ToArray, "\")
        End Sub

        Public Function AccVb_LoadStringFromFile(ByVal sFilePath As String, Optional ByVal enc As Encoding = Nothing, Optional ByVal bErrMsg As Boolean = False) As String
            Try
                Return File.ReadAllText(sFilePath, If(enc, AccVb_Encoding))
            Catch ex As Exception
                If bErrMsg Then AccVb_AppError("LoadStringFromFile", "Can not read '" & sFilePath & "': " & ex.Message)
                Return ""
            End Try
        End Function

        Public Function AccVb_RegGetValue(ByVal sKeyPath As String, ByVal sValueName As String) As String
            Return CStr(Microsoft.Win32.Registry.GetValue(sKeyPath, sValueName, Nothing))
        End Function

        Public Function AccVb_GetMultipleFilePathFromDroppedData(ByVal oData As IDataObject) As String
            If oData Is Nothing OrElse Not oData.GetDataPresent(DataFormats.FileDrop) Then Return ""
            Return Join(CType(oData.GetData(DataFormats.FileDrop), String()), "|")
        End Function

        Public Sub AccVb_CreateAlarmFile(ByVal sDir As String, ByVal sText As String)
            WriteStatusFile(sDir, "Alarm", sText)
        End Sub

        Public Sub AccVb_CreateRoutineCallFile(ByVal sDir As String, ByVal sText As String, ByVal iIntervalSec As Integer)
            WriteStatusFile(sDir, "RoutineCall", sText & vbCrLf & "NextCallWithinSec=" & iIntervalSec)
        End Sub

        ''' <summary>
        ''' Writes a new file &lt;kind&gt;_&lt;app&gt;_&lt;time&gt;.txt into the folder; an empty folder writes nothing.
        ''' </summary>
        Private Sub WriteStatusFile(ByVal sDir As String, ByVal sKind As String, ByVal sText As String)
            If Len(sDir) = 0 Then Exit Sub
            Try
                Dim sFile As String = sKind & "_" & AccVb_GetAppName() & "_" & Now.ToString("yyyyMMdd_HHmmss_fffffff") & ".txt"
                File.WriteAllText(Path.Combine(sDir, sFile), DateAndTimeLib.DAT_GetCurrentTimeInDisplayFormat() & vbCrLf & sText, AccVb_Encoding)
            Catch ex As Exception
                LogMgr.LogMsg("AccVbLib", "Can not write " & sKind & " file in '" & sDir & "': " & ex.Message, cLogMgr.eLogMsgType.Errors)
            End Try
        End Sub
#End Region

    End Module

    ''' <summary>
    ''' The program's command line: GetItem(n) is the n-th argument, GetValue(name) the value of a
    ''' name=value argument.
    ''' </summary>
    Public Class cCmdLineArgs
        Private ReadOnly m_asArgs() As String

        ''' <summary>
        ''' Without arguments, the program's own command line (item 0 is the program).
        ''' </summary>
        Public Sub New(Optional ByVal asArgs() As String = Nothing)
            m_asArgs = If(asArgs, Environment.GetCommandLineArgs())
        End Sub

        Public Function GetItem(ByVal iIdx As Integer) As String
            Return If(iIdx >= 0 AndAlso iIdx < m_asArgs.Length, m_asArgs(iIdx), "")
        End Function

        Public Function GetValue(ByVal sName As String, ByVal sDefault As String) As String
            For Each sArg As String In m_asArgs
                If sArg.StartsWith(sName & "=", StringComparison.OrdinalIgnoreCase) Then Return sArg.Substring(sName.Length + 1)
            Next
            Return sDefault
        End Function
    End Class

End Namespace
