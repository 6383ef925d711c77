' Wraps an asynchronous file-access component. The shared MPF_Init and MPF_Shutdown start and stop
' it for the whole process, and each instance owns one MultipointFile object through which it
' sends text commands. Each command method builds a string of key=value pairs separated by
' semicolons, sends it, and returns True when the component accepted it. The outcome then arrives
' in m_oMpfo_MpfEvent, which parses the event description and raises the matching ev* event. When
' a command is refused up front, the same ev* event is raised at once with an error number and the
' method returns False, so callers can handle both paths in one event handler.
Option Strict Off
Option Explicit On

Imports AccVbLib.Win32
Imports AccVbLib

Public Class cMultipointFileX
    Inherits cAccVbClass

#Region "Ctor / Dtor"
    ''' <summary>
    ''' Each instance owns its own MultipointFile. Its events reach m_oMpfo_MpfEvent through
    ''' WithEvents, and it is released in Me_evDispose.
    ''' </summary>
    Public Sub New()
        m_oMpfo = New Melnorel.MultipointFile()
    End Sub
#End Region

#Region "MPF_Init / MPF_Shutdown"
    ''' <summary>
    ''' Initializes the component for the whole process and returns whatever error text it wrote
    ''' into the buffer. iQueueSize and sLogFileName go straight to InitDll. A nonzero status is
    ''' logged and shown as a critical message, but the method still returns normally, so callers
    ''' must inspect the returned text or rely on the message.
    ''' </summary>
    Public Shared Function MPF_Init(Optional ByVal sLogFileName As String = "", Optional ByVal bDebug As Boolean = True, Optional ByVal iQueueSize As UInteger = 20) As String
        ' This is a shared flag, so it also switches logging on or off for every instance and for
        ' ValidateMultipleFilePath.
        sh_bDebug = bDebug

        ' InitDll writes its error message into this buffer of 65536 null characters. The text is
        ' converted back to a VB string on return.
        Dim sErrorMessage As String = New String(vbNullChar, &H10000)

        Dim iMpf_Status As Melnorel.MultipointFile.MPF_STATUS
        iMpf_Status = Melnorel.MultipointFile.InitDll(iQueueSize, DLL_REGISTRATION_KEY, sLogFileName, sErrorMessage)

        If iMpf_Status <> 0 Then
            LogMgr.LogMsg("MPF", "MPF_Initialize returns value " & iMpf_Status, Interfaces.ILogger.eLogLevel.LOGLEVEL_VERBOSE)

            ' Two statuses get their own texts; any other nonzero value is shown with its number
            ' appended.
            Select Case iMpf_Status
                Case Melnorel.MultipointFile.MPF_STATUS.MPFS_InvalidRegistration
                    Call AccVb_Msg(Nothing, AccVbLib.AccVbLib.MSGLEVEL.CRITICAL_ERROR, f_oMultiLang.GetText(27, "Multipler Dateizugriff"), f_oMultiLang.GetText(28, "Ungültige Authentifizierung bei AccMulFileDLL.dll"),
                        "?", Nothing, "", "", AccVbLib.AccVbLib.MSG_ACCEPTSTAT.OK, True, True)

                Case Melnorel.MultipointFile.MPF_STATUS.MPFS_FatalError
                    Call AccVb_Msg(Nothing, AccVbLib.AccVbLib.MSGLEVEL.CRITICAL_ERROR, f_oMultiLang.GetText(27, "Multipler Dateizugriff"), f_oMultiLang.GetText(29, "Letzte Sitzung nicht ordnungsgemäß beendet?"),
                        f_oMultiLang.GetText(30, "Bitte Software beenden und neu starten!"), Nothing, "", "", AccVbLib.AccVbLib.MSG_ACCEPTSTAT.OK, True, True)

                Case Else
                    Call AccVb_Msg(Nothing, AccVbLib.AccVbLib.MSGLEVEL.CRITICAL_ERROR, f_oMultiLang.GetText(27, "Multipler Dateizugriff"), f_oMultiLang.GetText(31, "MPF_Init Fehlercode") & " " & iMpf_Status, "", Nothing, "", "", AccVbLib.AccVbLib.MSG_ACCEPTSTAT.OK, True, True)
            End Select
        End If

        Return AccVb_ConvertCStringToVBString(sErrorMessage)
    End Function

    ''' <summary>
    ''' Releases the process-wide component. The forced collection and the wait for finalizers make
    ''' any pending finalizers run before CloseDll rather than after it. Exceptions are only written
    ''' to the temporary log, so shutdown never throws.
    ''' </summary>
    Public Shared Sub MPF_Shutdown()
        Try
            GC.Collect()
            GC.WaitForPendingFinalizers()
            Call Melnorel.MultipointFile.CloseDll()

        Catch ex As Exception
            Call AccVbLib.AccVbLib.LogMgr.TempLogging("MPF_Shutdown", ex.ToString())
        End Try
    End Sub
#End Region


#Region "ValidateMultipleFilePath"
    ''' <summary>
    ''' Normalizes a list of paths separated by '|' into a '|'-separated list of directories, each
    ''' followed by a backslash and sExtension. Each entry is trimmed, passed through
    ''' AccVb_AddBackslash and AccVb_CutDoubleDotDirs, and cut before its last backslash. Entries of
    ''' one character or less are dropped, so an empty input yields an empty string.
    ''' </summary>
    Public Shared Function ValidateMultipleFilePath(ByVal sPath As String, Optional ByVal sExtension As String = "") As String
        Dim asPaths() As String
        Dim sPath1 As String
        Dim sMPath As New Text.StringBuilder()

        asPaths = Split(sPath, "|")

        For Each sPath1 In asPaths
            sPath1 = Trim(sPath1)
            AccVbLib.AccVbLib.AccVb_AddBackslash(sPath1)
            AccVbLib.AccVbLib.AccVb_CutDoubleDotDirs(sPath1)

            If Len(sPath1) > 1 Then
                Try
                    Dim idx As Integer
                    ' Example: for an entry 'C:\data\' at this point, idx is 8 and Substring(0, 7)
                    ' gives 'C:\data'. The appended part is then 'C:\data\' plus sExtension.
                    idx = InStrRev(sPath1, "\")
                    If idx <> 0 Then
                        sPath1 = sPath1.Substring(0, idx - 1)
                    End If

                    ' The separator is added only between kept entries, so dropped entries leave
                    ' no empty slots.
                    If sMPath.Length <> 0 Then sMPath.Append("|")
                    sMPath.Append(sPath1 & "\" & sExtension)

                Catch ex As Exception
                    ' A failing entry is skipped, and it is logged only when sh_bDebug is set. The
                    ' remaining entries are still processed.
                    If sh_bDebug Then LogMgr.LogMsg(Nothing, "cMultipointFileX.ValidateMultipleFilePath(" & sPath & ") has detected invalid file path '" & sPath1 & "'", AccVbLib.Interfaces.ILogger.eLogLevel.LOGLEVEL_VERBOSE)
                End Try
            End If
        Next
        Return sMPath.ToString()
    End Function

    ''' <summary>
    ''' The number of entries that ValidateMultipleFilePath keeps.
    ''' </summary>
    Public Shared Function fValidateMultipleFilePathCnt(ByVal sPath As String) As Integer
        ' Counts the entries of the result built without an extension. The extension does not
        ' change how many entries are kept.
        Return AccVb_SeparatedStringsCnt(ValidateMultipleFilePath(sPath))
    End Function
#End Region


#Region "MPF events"
    ''' <summary>
    ''' Declared WithEvents so that MultipointFileEvent reaches m_oMpfo_MpfEvent.
    ''' </summary>
    Private WithEvents m_oMpfo As Melnorel.MultipointFile

    ''' <summary>
    ''' Runs when the base class raises evDispose and hands the MultipointFile to cObjectMgr for
    ''' disposal.
    ''' </summary>
    Private Sub Me_evDispose() Handles MyBase.evDispose
        Call cObjectMgr.DisposeObj(Of Melnorel.MultipointFile)(m_oMpfo)
    End Sub

    ''' <summary>
    ''' Every ev* event carries the error number lEno, its text sErrMsg and sUsrData; lEno 0 means
    ''' success. On refusal, sUsrData is the caller's value as passed in. Otherwise it is the uda
    ''' parameter as read from the event description.
    ''' </summary>
    Public Event evMpfaDiskFreeSpace(ByVal sFreeBytesApp As String, ByVal sFreeBytesDisk As String, ByVal sTotalBytesDisk As String, ByVal sFilePath As String, ByVal lEno As Integer, ByVal sErrMsg As String, ByVal sUsrData As String)
    Public Event evMpfaDir(ByVal sData As String, ByVal sFilePath As String, ByVal lEno As Integer, ByVal sErrMsg As String, ByVal sUsrData As String)
    Public Event evMpfaWrite(ByVal sFilePath As String, ByVal lEno As Integer, ByVal sErrMsg As String, ByVal sUsrData As String)
    Public Event evMpfaRead(ByVal aby() As Byte, ByVal sFilePath As String, ByVal dtLastWriteTime As Date, ByVal lEno As Integer, ByVal sErrMsg As String, ByVal sUsrData As String)
    Public Event evMpfaCopy(ByVal sFilePathSrc As String, ByVal sFilePathDst As String, ByVal lEno As Integer, ByVal sErrMsg As String, ByVal sUsrData As String)
    Public Event evMpfaDelete(ByVal sFilePath As String, ByVal lEno As Integer, ByVal sErrMsg As String, ByVal sUsrData As String)
#End Region

#Region "Commands"
    ''' <summary>
    ''' Requests free-space figures for sFilePath. All command methods share one pattern. User data
    ''' containing a double quote is refused, because it is wrapped in quotes inside the command.
    ''' Otherwise the command is sent, and True only means it was accepted; the figures follow later
    ''' in evMpfaDiskFreeSpace.
    ''' </summary>
    Public Function DiskFreeSpace(ByVal sFilePath As String, Optional ByVal sUsrData As String = "") As Boolean
        Call Log("DiskFreeSpace(" & sFilePath & ", " & sUsrData & ")")

        If InStr(1, sUsrData, """") Then
            ' Raised before False is returned, so subscribers see the error before the caller sees
            ' the result.
            RaiseEvent evMpfaDiskFreeSpace("", "", "", sFilePath, eMpfErrors.MPFE_NoQuotasAllowedInUsrData, f_oMultiLang.GetText(32, "No "" allowed in user data"), sUsrData)
            Return False
        End If

        ' Example: user data Temp becomes "Temp", and the command reads
        ' cmd=dfs;fil=<path>;uda="Temp".
        Dim sQuotedUsrData As String = """" & sUsrData & """"
        Dim iMpf_Status As Melnorel.MultipointFile.MPF_STATUS
        iMpf_Status = m_oMpfo.SendCommand("cmd=dfs;fil=" & sFilePath & ";uda=" & sQuotedUsrData)

        If iMpf_Status = Melnorel.MultipointFile.MPF_STATUS.MPFS_Ok Then
            Return True
        End If

        ' On refusal the status minus one is passed as the error number, together with the
        ' component's current error text.
        RaiseEvent evMpfaDiskFreeSpace("", "", "", sFilePath, iMpf_Status - 1, m_oMpfo.GetErrorText(), sUsrData)
        Return False
    End Function

    ''' <summary>
    ''' Lists the files of sFilePath. The command fixes typ=f and inf=0, and the listing comes back
    ''' escaped in the lst parameter, which the event handler decodes.
    ''' </summary>
    Public Function DirFiles(ByVal sFilePath As String, Optional ByVal sUsrData As String = "") As Boolean
        Call Log("DirFiles(" & sFilePath & ", " & sUsrData & ")")

        If InStr(1, sUsrData, """") Then
            RaiseEvent evMpfaDir("", sFilePath, eMpfErrors.MPFE_NoQuotasAllowedInUsrData, f_oMultiLang.GetText(32, "No "" allowed in user data"), sUsrData)
            Return False
        End If

        Dim sQuotedUsrData As String = """" & sUsrData & """"
        Dim iMpf_Status As Melnorel.MultipointFile.MPF_STATUS
        iMpf_Status = m_oMpfo.SendCommand("cmd=dir;fil=" & sFilePath & ";typ=f;inf=0;uda=" & sQuotedUsrData)

        If iMpf_Status = Melnorel.MultipointFile.MPF_STATUS.MPFS_Ok Then
            Return True
        End If

        RaiseEvent evMpfaDir("", sFilePath, iMpf_Status - 1, m_oMpfo.GetErrorText(), sUsrData)
        Return False
    End Function

    ''' <summary>
    ''' abyData goes to SendCommand alongside the command text. It must not be Nothing, because its
    ''' Length is read for the log line.
    ''' </summary>
    Public Function WriteFile(ByVal sFilePath As String, ByVal abyData() As Byte, Optional ByVal sUsrData As String = "") As Boolean
        Call Log("WriteFile(" & sFilePath & ", " & sUsrData & ") with " & abyData.Length & " byte")

        If InStr(1, sUsrData, """") Then
            RaiseEvent evMpfaWrite(sFilePath, eMpfErrors.MPFE_NoQuotasAllowedInUsrData, f_oMultiLang.GetText(32, "No "" allowed in user data"), sUsrData)
            Return False
        End If

        Dim sQuotedUsrData As String = """" & sUsrData & """"
        Dim iMpf_Status As Melnorel.MultipointFile.MPF_STATUS
        iMpf_Status = m_oMpfo.SendCommand("cmd=wri;fil=" & sFilePath & ";uda=" & sQuotedUsrData, abyData)

        If iMpf_Status = Melnorel.MultipointFile.MPF_STATUS.MPFS_Ok Then
            Return True
        End If

        RaiseEvent evMpfaWrite(sFilePath, iMpf_Status - 1, m_oMpfo.GetErrorText(), sUsrData)
        Return False
    End Function

    ''' <summary>
    ''' The bytes arrive later in evMpfaRead. The refusal event passes Nothing for the data and for
    ''' the date.
    ''' </summary>
    Public Function ReadFile(ByVal sFilePath As String, Optional ByVal sUsrData As String = "") As Boolean
        Call Log("ReadFile(" & sFilePath & ", " & sUsrData & ")")

        If InStr(1, sUsrData, """") Then
            RaiseEvent evMpfaRead(Nothing, sFilePath, Nothing, eMpfErrors.MPFE_NoQuotasAllowedInUsrData, f_oMultiLang.GetText(32, "No "" allowed in user data"), sUsrData)
            Return False
        End If

        Dim sQuotedUsrData As String = """" & sUsrData & """"
        Dim iMpf_Status As Melnorel.MultipointFile.MPF_STATUS
        iMpf_Status = m_oMpfo.SendCommand("cmd=rea;fil=" & sFilePath & ";uda=" & sQuotedUsrData)

        If iMpf_Status = Melnorel.MultipointFile.MPF_STATUS.MPFS_Ok Then
            Return True
        End If

        RaiseEvent evMpfaRead(Nothing, sFilePath, Nothing, iMpf_Status - 1, m_oMpfo.GetErrorText(), sUsrData)
        Return False
    End Function

    ''' <summary>
    ''' bCopyOnlyIfNotExists adds cmo=dne to the command, placed between the dst and uda parameters.
    ''' </summary>
    Public Function CopyFile(ByVal sSrcPath As String, ByVal sDstPath As String, Optional ByVal sUsrData As String = "", Optional ByVal bCopyOnlyIfNotExists As Boolean = False) As Boolean
        Call Log("CopyFile " & sSrcPath & " --> " & sDstPath & "...")

        If InStr(1, sUsrData, """") Then
            RaiseEvent evMpfaCopy(sSrcPath, sDstPath, eMpfErrors.MPFE_NoQuotasAllowedInUsrData, f_oMultiLang.GetText(32, "No "" allowed in user data"), sUsrData)
            Return False
        End If

        Dim sQuotedUsrData As String = """" & sUsrData & """"
        Dim sNotExist As String
        If bCopyOnlyIfNotExists Then
            sNotExist = ";cmo=dne"
        Else
            sNotExist = ""
        End If

        Dim iMpf_Status As Melnorel.MultipointFile.MPF_STATUS
        iMpf_Status = m_oMpfo.SendCommand("cmd=cpy;fil=" & sSrcPath & ";dst=" & sDstPath & sNotExist & ";uda=" & sQuotedUsrData)

        If iMpf_Status = Melnorel.MultipointFile.MPF_STATUS.MPFS_Ok Then
            Return True
        End If

        RaiseEvent evMpfaCopy(sSrcPath, sDstPath, iMpf_Status - 1, m_oMpfo.GetErrorText(), sUsrData)
        Return False
    End Function

    ''' <summary>
    ''' The same pattern as the other commands; the outcome arrives as evMpfaDelete.
    ''' </summary>
    Public Function DeleteFile(ByVal sFilePath As String, Optional ByVal sUsrData As String = "") As Boolean
        Call Log("DeleteFile " & sFilePath & "...")

        If InStr(1, sUsrData, """") Then
            RaiseEvent evMpfaDelete(sFilePath, eMpfErrors.MPFE_NoQuotasAllowedInUsrData, f_oMultiLang.GetText(32, "No "" allowed in user data"), sUsrData)
            Return False
        End If

        Dim sQuotedUsrData As String = """" & sUsrData & """"

        Dim iMpf_Status As Melnorel.MultipointFile.MPF_STATUS
        iMpf_Status = m_oMpfo.SendCommand("cmd=del;fil=" & sFilePath & ";uda=" & sQuotedUsrData)
        If iMpf_Status = Melnorel.MultipointFile.MPF_STATUS.MPFS_Ok Then
            Return True
        End If

        RaiseEvent evMpfaDelete(sFilePath, iMpf_Status - 1, m_oMpfo.GetErrorText(), sUsrData)
        Return False
    End Function
#End Region


#Region "Event Handler"

    ''' <summary>
    ''' Decodes each MultipointFileEvent description (key=value pairs separated by ';') and raises
    ''' the ev* event that matches its evt value. An evt value not listed here raises nothing. A
    ''' nonzero eno, apart from 995 on reads, is passed on with the err parameter as the message. A
    ''' zero eno raises the success form with error number 0 and no text.
    ''' </summary>
    Private Sub m_oMpfo_MpfEvent(ByVal sDescription As String, ByVal data As Object) Handles m_oMpfo.MultipointFileEvent
        Try
            'Data is a string with multiple parameter, for example:
            'eno=0;evt=del;fil=C:\test.cfg;uda="Temp"

            'cmd=dfs LIBSYFi6D_SNLKSDF 23     'DiskFreeSpace
            'eno=0;evt=dfs;fil=libsyfo.zzz;fba=963047594496;tfb=999999997210624;tnb=109953748992;uda="Temp"

            'cmd=wri libsyfim_SNLKSDF 24      'FileWrite
            ' eno=0;evt=wri;fil=libsyfo.zzz;siz=5;uda="Temp"

            'cmd=rea LIBSYFi6D_SNLKSDF 21     'FileRead
            'Data=<$50 44 46 2D 31 52 ... StructureConst.CRLFi, Description: eno=0;evt=rea;dhm=<MEMPTR: 6>;dsz=47882;fil=c:\le\tm\tola810a.dll;lwt=<129538790021492140>;siz=47882;uda="Temp"

            'cmd=cpy libsyfim_SNLKSDF 22      'FileCopy
            'eno=0;evt=cpy;fil=libsyfo.zzz;siz=0;uda="Temp"

            'cmd=del 'DeleteFile
            'eno=0;evt=del;fil=C:\test.cfg;uda=Temp

            Dim errorNo_s As String = AccVb_GetParam(sDescription, "eno", ";", "=")
            Dim errorNo As Integer = AccVb_String2Int32(errorNo_s)
            ' An eno of 997 ends the handler without raising any event, so subscribers get no
            ' result for that notification.
            If errorNo = 997 Then
                Return
            End If

            Dim sEvt As String = AccVb_GetParam(sDescription, "evt", ";", "=")
            Select Case sEvt
                Case "dfs"
                    ' An absent or zero eno is success. Any other value is passed on together with
                    ' the err text.
                    If errorNo = 0 Then
                        Dim sFileName As String = AccVb_GetParam(sDescription, "fil", ";", "=")
                        Dim UsrData As String = AccVb_GetParam(sDescription, "uda", ";", "=")

                        Dim sFreeBytesApp As String = AccVb_GetParam(sDescription, "fba", ";", "=")
                        Dim sFreeBytesDisk As String = AccVb_GetParam(sDescription, "tfb", ";", "=")
                        Dim sTotalBytesDisk As String = AccVb_GetParam(sDescription, "tnb", ";", "=")

                        RaiseEvent evMpfaDiskFreeSpace(sFreeBytesApp, sFreeBytesDisk, sTotalBytesDisk, sFileName, 0, Nothing, UsrData)
                    Else
                        Dim sFileName As String = AccVb_GetParam(sDescription, "fil", ";", "=")
                        Dim sErrorMsg As String = AccVb_GetParam(sDescription, "err", ";", "=")
                        Dim UsrData As String = AccVb_GetParam(sDescription, "uda", ";", "=")
                        RaiseEvent evMpfaDiskFreeSpace("", "", "", sFileName, errorNo, sErrorMsg, UsrData)
                    End If

                Case "dir"
                    If errorNo = 0 Then
                        ' The lst value is de-escaped before it is passed on as sData.
                        Dim sResult As String = AccVb_DeEscaping(AccVb_GetParam(sDescription, "lst", ";", "="))
                        Dim sFileName As String = AccVb_GetParam(sDescription, "fil", ";", "=")
                        Dim UsrData As String = AccVb_GetParam(sDescription, "uda", ";", "=")
                        RaiseEvent evMpfaDir(sResult, sFileName, 0, Nothing, UsrData)
                    Else
                        Dim sFileName As String = AccVb_GetParam(sDescription, "fil", ";", "=")
                        Dim sErrorMsg As String = AccVb_GetParam(sDescription, "err", ";", "=")
                        Dim UsrData As String = AccVb_GetParam(sDescription, "uda", ";", "=")
                        RaiseEvent evMpfaDir(Nothing, sFileName, errorNo, sErrorMsg, UsrData)
                    End If

                Case "wri"
                    If errorNo = 0 Then
                        Dim sFileName As String = AccVb_GetParam(sDescription, "fil", ";", "=")
                        Dim UsrData As String = AccVb_GetParam(sDescription, "uda", ";", "=")
                        RaiseEvent evMpfaWrite(sFileName, 0, Nothing, UsrData)

                    Else
                        Dim sFileName As String = AccVb_GetParam(sDescription, "fil", ";", "=")
                        Dim sErrorMsg As String = AccVb_GetParam(sDescription, "err", ";", "=")
                        Dim UsrData As String = AccVb_GetParam(sDescription, "uda", ";", "=")

                        ' For error 32 on writing, a localized hint (text 5) is appended to the
                        ' component's error text after a blank line.
                        If errorNo = 32 Then
                            sErrorMsg = sErrorMsg & vbCrLf & vbCrLf & f_oMultiLang.GetText(5,
                                        "Bitte prüfen Sie:\r" +
                                        "-Ist die Datei schreibgeschützt?\r" +
                                        "-Oder noch in einer anderen Anwendung geöffnet?\r" +
                                        "-Verfügen Sie über die Berechtigung zum Schreiben dieser Datei?\r" +
                                        "Bitte http://www.support.example/KB/KB000001.pdf beachten")
                        End If

                        RaiseEvent evMpfaWrite(sFileName, errorNo, sErrorMsg, UsrData)
                    End If

                Case "rea"
                    If errorNo = 0 Then
                        Dim sFileName As String = AccVb_GetParam(sDescription, "fil", ";", "=")
                        Dim UsrData As String = AccVb_GetParam(sDescription, "uda", ";", "=")
                        Dim sDhm As String = AccVb_GetParam(sDescription, "dhm", ";", "=")
                        Dim dsz_s As String = AccVb_GetParam(sDescription, "dsz", ";", "=")
                        Dim str_lwt As String = AccVb_GetParam(sDescription, "lwt", ";", "=")
                        ' lwt holds a UTC FILETIME, a count of 100-nanosecond ticks since 1601.
                        ' When lwt is absent, the date keeps its default value.
                        Dim lastWriteTime As Date = If(Len(str_lwt), DateTime.FromFileTimeUtc(AccVb_String2Int64(str_lwt)), Nothing)

                        ' Without dhm there is no memory handle, so only in this branch is the
                        ' handle cleanup below skipped.
                        If Len(sDhm) = 0 Then
                            RaiseEvent evMpfaRead(Nothing, sFileName, lastWriteTime, eMpfErrors.MPFE_MissingParamDhm, "missing parameter 'dhm' in multipoint file event description '" & sDescription & "'", UsrData)
                        Else
                            ' dhm is a global memory handle given as a number. This handler owns
                            ' it and unlocks and frees it after each of the three branches below.
                            Dim hDhm As IntPtr = AccVb_String2Int64(sDhm)
                            Dim iLen As Int64 = AccVb_String2Int64(dsz_s)

                            ' A zero length yields an empty array, not Nothing, and a success
                            ' event, without locking the handle.
                            If iLen = 0 Then
                                Dim aby(-1) As Byte
                                RaiseEvent evMpfaRead(aby, sFileName, lastWriteTime, 0, Nothing, UsrData)
                            ElseIf iLen < 0 Then
                                RaiseEvent evMpfaRead(Nothing, sFileName, lastWriteTime, eMpfErrors.MPFE_DataLenIsNegative, "data len is negative in multipoint file event description '" & sDescription & "'", UsrData)
                            Else
                                Dim iptr As IntPtr
                                iptr = GlobalLock(hDhm)

                                If iptr = IntPtr.Zero Then
                                    RaiseEvent evMpfaRead(Nothing, sFileName, lastWriteTime, eMpfErrors.MPFE_NoValidMemPtr, "no valid memptr in multipoint file event description '" & sDescription & "'", UsrData)
                                Else
                                    ' New Byte(iLen - 1) has iLen elements. For dsz=47882 it holds
                                    ' 47882 bytes, and exactly that many are copied from the
                                    ' locked block.
                                    Dim aby As Byte() = New Byte(iLen - 1) {}

                                    Runtime.InteropServices.Marshal.Copy(iptr, aby, 0, iLen)
                                    ' Subscribers receive a managed copy, so the block can be
                                    ' freed right after the event returns.
                                    RaiseEvent evMpfaRead(aby, sFileName, lastWriteTime, 0, Nothing, UsrData)
                                End If
                            End If

                            GlobalUnlock(hDhm)
                            GlobalFree(hDhm)
                        End If
                    ElseIf errorNo = 995 Then
                        ' we get this error if the previous writing hasn't been completed yet
                        ' so we will be notified about the complete read a moment later
                    Else
                        Dim sFileName As String = AccVb_GetParam(sDescription, "fil", ";", "=")
                        Dim sErrorMsg As String = AccVb_GetParam(sDescription, "err", ";", "=")
                        Dim UsrData As String = AccVb_GetParam(sDescription, "uda", ";", "=")
                        ' The error path passes Nothing as the date, even when lwt is present.
                        RaiseEvent evMpfaRead(Nothing, sFileName, Nothing, errorNo, sErrorMsg, UsrData)
                    End If

                Case "cpy"
                    If errorNo = 0 Then
                        Dim sSrcPath As String = AccVb_GetParam(sDescription, "fil", ";", "=")
                        ' dst is read back from the event so that the copy event carries both
                        ' paths.
                        Dim sDstPath As String = AccVb_GetParam(sDescription, "dst", ";", "=")
                        Dim UsrData As String = AccVb_GetParam(sDescription, "uda", ";", "=")
                        RaiseEvent evMpfaCopy(sSrcPath, sDstPath, 0, Nothing, UsrData)

                    Else
                        Dim sSrcPath As String = AccVb_GetParam(sDescription, "fil", ";", "=")
                        Dim sDstPath As String = AccVb_GetParam(sDescription, "dst", ";", "=")
                        Dim sErrorMsg As String = AccVb_GetParam(sDescription, "err", ";", "=")
                        Dim UsrData As String = AccVb_GetParam(sDescription, "uda", ";", "=")

                        RaiseEvent evMpfaCopy(sSrcPath, sDstPath, errorNo, sErrorMsg, UsrData)
                    End If

                Case "del"
                    If errorNo = 0 Then
                        Dim sFileName As String = AccVb_GetParam(sDescription, "fil", ";", "=")
                        Dim UsrData As String = AccVb_GetParam(sDescription, "uda", ";", "=")
                        RaiseEvent evMpfaDelete(sFileName, 0, Nothing, UsrData)

                    Else
                        Dim sFileName As String = AccVb_GetParam(sDescription, "fil", ";", "=")
                        Dim sErrorMsg As String = AccVb_GetParam(sDescription, "err", ";", "=")
                        Dim UsrData As String = AccVb_GetParam(sDescription, "uda", ";", "=")

                        RaiseEvent evMpfaDelete(sFileName, errorNo, sErrorMsg, UsrData)
                    End If
            End Select

        Catch ex As Exception
            ' Any exception raised while decoding, or inside a subscriber's handler, is shown as a
            ' system error with the description attached. It is not passed back to the component.
            AccVb_Msg(Me, AccVbLib.AccVbLib.MSGLEVEL.ERROR_SYSTEM,
                      InstanceName,
                      ex.ToString(), "", Nothing, "in MPF event " & sDescription, "ExInMpfEvent", AccVbLib.AccVbLib.MSG_ACCEPTSTAT.OK, True, True)
        End Try
    End Sub
#End Region


#Region "Constants"
    ''' <summary>
    ''' Passed to InitDll in MPF_Init.
    ''' </summary>
    Private Const DLL_REGISTRATION_KEY As String = "<DLL_REGISTRATION_KEY>"

    ''' <summary>
    ''' Values -4 to -7 are produced by this class itself, either on refusal or for a malformed read
    ''' event. Other numbers reaching the events come from the component.
    ''' </summary>
    Public Enum eMpfErrors
        MPFE_NoError = 0
        MPFE_SyntaxError = 2
        MPFE_FatalError = -1
        MPFE_NoHandle = -2
        MPFE_FirstReadPending = -3
        MPFE_NoQuotasAllowedInUsrData = -4
        MPFE_NoValidMemPtr = -5
        MPFE_DataLenIsNegative = -6
        MPFE_MissingParamDhm = -7
    End Enum
#End Region


#Region "Logging"
    ''' <summary>
    ''' Shared by all instances. It stays True until MPF_Init sets it.
    ''' </summary>
    Private Shared sh_bDebug As Boolean = True
    ''' <summary>
    ''' Writes at detailed level only when sh_bDebug is set.
    ''' </summary>
    Private Sub Log(ByVal sMsg As String)
        If sh_bDebug Then
            LogMgr.LogMsg(Me, sMsg, AccVbLib.Interfaces.ILogger.eLogLevel.LOGLEVEL_DETAILED)
        End If
    End Sub
#End Region

End Class
