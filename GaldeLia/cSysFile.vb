' Wraps a native system-file library that keeps files inside one central system file, and offers
' store, append, load, list, size, close and delete operations on them. The shared constructor
' initialises the library once per process, checks the minimum versions of the DLL and the
' service, and sets a shared availability flag that Shutdown clears. Each instance remembers one
' current file name and a read offset. CheckFilename puts in the current name when an empty name
' is passed, and when the name changes it closes the old file and resets the offset. Writes are
' appended at the end in 64 KiB chunks, while reads fetch 64 KiB chunks from the stored offset, so
' each load continues where the previous one stopped.
Imports System.Text
Imports AccVbLib

Public Class cSysFile
    Inherits cAccVbClass

    ' Based on the chosen methods mode PF_SYSTEM of the DECL object, the Acc Sub System "AccBase"
    ' uses the central System file, located in the service path:
    '     "<Main_App_Pathname>\Service\Files\mData_<NodeOEM>_<NodeMode>.mde"
    ' which has both an Access DB file, containing the tables, as well as a binary segment, containing
    ' all the media files!
    ' With the use of a DLL inside the application process, one can manipulate the media files like
    ' an ordinary file system, but that mode requires an additional "system file service" process!

    Private Const MINVER_SYSFILESRV_DLL As String = "2.0.4.0"    ' Important: also update DLL path in service installer!!
    Private Const MINVER_SYSFILESRV_EXE As String = "1.2.2.0"    ' Important: also update EXE path in service installer!!

    ''' <summary>
    ''' Chunk size for both reads and writes, and the piece size that SysFile_LoadPiecewise returns.
    ''' </summary>
    Private Const SYSFILEBUFLEN As Integer = 65536
    ''' <summary>
    ''' Length of the null-filled buffer that SysFile_GetList hands to SystemFileGetList to receive
    ''' the listing text.
    ''' </summary>
    Private Const SYSFILEDIRLEN As Integer = 1048576

    ''' <summary>
    ''' Passed as the ulFlags argument: this class uses eFileEnd for every write and eFileBegin with
    ''' an explicit offset for every read.
    ''' </summary>
    Public Enum FILE_OFFSET_FLAG As Integer
        eFileNoOffset = 0
        eFileBegin = 1
        eFileEnd = 2
        eFileCurPos = 3
    End Enum

    ''' <summary>
    ''' The output buffers are preallocated null-filled strings whose length is passed alongside,
    ''' and the read and list calls return the count of characters filled, which callers cut with
    ''' Left.
    ''' </summary>
    Private Declare Function SystemFileInit Lib "AccSysFileDLL" Alias "_SFInit@16" (ByRef sAppAuthentification As String, ByRef sDebugLogFilePathName As String, ByVal lVersionInfoBufferLen As Integer, ByRef sVersionInfoBuffer As String) As Integer
    Private Declare Function SystemFileShutdown Lib "AccSysFileDLL" Alias "_SFShutdown@0" () As Integer

    Private Declare Function SystemFileWrite Lib "AccSysFileDLL" Alias "_SFWrite@20" (ByRef szSystemFilePathName As String, ByRef pData As String, ByVal ulDataLength As Integer, ByVal iOffset As Integer, ByVal ulFlags As Integer) As Integer
    Private Declare Function SystemFileRead Lib "AccSysFileDLL" Alias "_SFRead@20" (ByRef szSystemFilePathName As String, ByRef pData As String, ByVal ulDataLength As Integer, ByVal iOffset As Integer, ByVal ulFlags As Integer) As Integer
    Private Declare Function SystemFileFlush Lib "AccSysFileDLL" Alias "_SFFlush@4" (ByRef szSystemFilePathName As String) As Integer
    Private Declare Function SystemFileClose Lib "AccSysFileDLL" Alias "_SFClose@4" (ByRef szSystemFilePathName As String) As Integer
    Private Declare Function SystemFileDelete Lib "AccSysFileDLL" Alias "_SFDelete@4" (ByRef szSystemFilePathName As String) As Integer
    Private Declare Function SystemFileGetList Lib "AccSysFileDLL" Alias "_SFGetList@16" (ByRef szSystemFilePath As String, ByVal bSubTree As Integer, ByRef pData As String, ByVal ulDataLength As Integer) As Integer

    '----------------------------------------------------- SysFile_xxx Members ------------------------------------------------------

    Private Shared m_bIsAvailable As Boolean = False

    Private m_sCurrentFileName As String = ""
    Private m_lReadPtr As Integer = 0

    ''' <summary>
    ''' Runs once, before the class is first used, and does nothing while the application is
    ''' shutting down. Only a return of 0 makes the library available; 1, 2 and any other code show
    ''' a critical message and leave the flag False.
    ''' </summary>
    Shared Sub New()
        ' No Exit Sub allowed -> please consider the complete file content.

        If AccVb_AppStatus <> APPSTATUS.APPSTATUS_SHUTDOWN Then
            ' 4096-character buffer that the library fills with version information, which is
            ' converted to a VB string before the version checks and logging.
            Dim sVersionInfoBuffer As String = New String(CChar(vbNullChar), 4096)
            Dim iRet As Integer
            Dim sAppAuthentification As String = "<APP_AUTHENTICATION>"
            Dim sDebugLogFilePathName As String = ""
            iRet = SystemFileInit(sAppAuthentification, sDebugLogFilePathName, Len(sVersionInfoBuffer), sVersionInfoBuffer)
            sVersionInfoBuffer = AccVb_ConvertCStringToVBString(sVersionInfoBuffer)

            If iRet <> 0 Then LogMgr.LogMsg("SYSFILE", "cSysFileDll.New - SystemFileInit() returns " & iRet, cLogMgr.eLogMsgType.Errors)
            Select Case iRet
                Case 0  ' S_OK
                    m_bIsAvailable = True
                    ' Check DLL minimum version (also up to "meta version"):
                    If AccVb_CheckModuleVersion(sVersionInfoBuffer, "AccSysFileDLL.dll", MINVER_SYSFILESRV_DLL, False, False, True) <> MODULECHECK.MODULECHECK_SUCCESSFUL Then
                        Shutdown()
                        AccVb_CheckModuleVersion(sVersionInfoBuffer, "AccSysFileDLL.dll", MINVER_SYSFILESRV_DLL, True, True, True)
                    End If
                    ' Check SRV minimum version (also up to "meta version"):
                    If AccVb_CheckModuleVersion(sVersionInfoBuffer, "AccSysFileSRV.exe", MINVER_SYSFILESRV_EXE, False, False, True) <> MODULECHECK.MODULECHECK_SUCCESSFUL Then
                        Shutdown()
                        AccVb_CheckModuleVersion(sVersionInfoBuffer, "AccSysFileSRV.exe", MINVER_SYSFILESRV_EXE, True, True, True)
                    End If
                    ' Still true only if both version checks passed, because either failure ran
                    ' Shutdown.
                    If m_bIsAvailable Then LogMgr.LogMsg("SYSFILE", "SysFileService (SFS) was initialised - versioninfo:" & vbNewLine & sVersionInfoBuffer, cLogMgr.eLogMsgType.FlowTracking)
                Case 1  ' S_FALSE - senseless part of the code..
                    AccVb_Msg(Nothing, MSGLEVEL.MSGLEVEL_CRITICAL Or MSGLEVEL.MSGLEVEL_CUSTOM, f_oMultiLang.GetText(59, "Initialisation SysFileService"), f_oMultiLang.GetText(60, "Ungültige Authentifizierung bei der AccSysFileDLL.dll."), "?", Nothing, "", "", MSG_ACCEPTSTAT.MSG_ACCEPTSTAT_OK, True, True)
                Case 2
                    AccVb_Msg(Nothing, MSGLEVEL.MSGLEVEL_CRITICAL Or MSGLEVEL.MSGLEVEL_CUSTOM, f_oMultiLang.GetText(59, "Initialisation SysFileService"), f_oMultiLang.GetText(61, "Der Dienst 'AccSysFileSRV' läuft nicht.\n-> Bitte Service installieren und starten!"), "!", Nothing, "", "", MSG_ACCEPTSTAT.MSG_ACCEPTSTAT_OK, True, True)
                Case Else
                    AccVb_Msg(Nothing, MSGLEVEL.MSGLEVEL_CRITICAL Or MSGLEVEL.MSGLEVEL_CUSTOM, f_oMultiLang.GetText(59, "Initialisation SysFileService"), f_oMultiLang.GetText(62, "Fehlercode %0.", CStr(iRet)), "?", Nothing, "", "", MSG_ACCEPTSTAT.MSG_ACCEPTSTAT_OK, True, True)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' The flag guard means the native shutdown runs at most once per successful init, and later
    ''' calls do nothing.
    ''' </summary>
    Public Shared Sub Shutdown()
        If m_bIsAvailable Then
            SystemFileShutdown()
            m_bIsAvailable = False
        End If
    End Sub

    Public Shared ReadOnly Property IsAvailable() As Boolean
        Get
            Return m_bIsAvailable
        End Get
    End Property

    ''' <summary>
    ''' Store deletes any existing file before writing, whereas Append adds to its end; both return
    ''' the summed counts from the native write.
    ''' </summary>
    Public Function SysFile_Store(s As String, Optional sFileName As String = "") As Integer

        SysFile_Store = WriteSysFile(s, sFileName, True)
    End Function

    Public Function SysFile_Append(s As String, Optional sFileName As String = "") As Integer

        SysFile_Append = WriteSysFile(s, sFileName, False)
    End Function

    Public Sub SysFile_Flush(Optional sFileName As String = "")

        sFileName = CheckFilename(sFileName)
        SystemFileFlush(sFileName)
    End Sub

    ''' <summary>
    ''' Load resets the offset to 0, and LoadNew continues from this instance's offset. An lMaxLen
    ''' of 0 reads until a chunk comes back short.
    ''' </summary>
    Public Function SysFile_Load(Optional sFileName As String = "", Optional lMaxLen As Integer = 0) As String

        Return ReadSysFile(sFileName, True, lMaxLen)
    End Function

    Public Function SysFile_LoadNew(Optional sFileName As String = "", Optional lMaxLen As Integer = 0) As String

        Return ReadSysFile(sFileName, False, lMaxLen)
    End Function

    ''' <summary>
    ''' The static name is kept per instance. Passing a name restarts that file from its beginning
    ''' with a 64 KiB piece, and calling without a name returns the next piece of the last named
    ''' file. The result is "" once the data is used up or when no name was ever given.
    ''' </summary>
    Public Function SysFile_LoadPiecewise(Optional sFileName As String = "") As String
        Static s_sCurrentFileName As String = ""


        If Len(sFileName) Then
            s_sCurrentFileName = sFileName
            SysFile_LoadPiecewise = ReadSysFile(s_sCurrentFileName, True, SYSFILEBUFLEN)
        ElseIf Len(s_sCurrentFileName) Then
            SysFile_LoadPiecewise = ReadSysFile(s_sCurrentFileName, False, SYSFILEBUFLEN)
        Else
            SysFile_LoadPiecewise = ""
        End If
    End Function

    ''' <summary>
    ''' A file counts as existing when a non-recursive listing of its exact path returns any text.
    ''' </summary>
    Public Function SysFile_Exist(ByVal sFileName As String) As Boolean

        SysFile_Exist = Len(SysFile_GetList(sFileName, False)) <> 0
    End Function

    ''' <summary>
    ''' Expects exactly one listing line of the form name, tab, size, newline. For "a.txt" &amp;
    ''' vbTab &amp; "123" &amp; vbNewLine, lPos is 6 and lPos2 is 10, nothing follows Substring(11),
    ''' and Substring(6, 3) gives "123". Any other shape returns 0.
    ''' </summary>
    Public Function SysFile_GetSize(ByVal sFileName As String) As Integer
        Dim sDirEntry As String
        Dim lPos As Integer, lPos2 As Integer

        sDirEntry = SysFile_GetList(sFileName, False)
        If Len(sDirEntry) Then
            lPos = InStr(1, sDirEntry, vbTab)
            If lPos > 0 Then
                lPos2 = InStr(lPos, sDirEntry, vbNewLine)
                If lPos2 > 0 Then
                    If Len(sDirEntry.Substring(lPos2 + 1)) = 0 Then
                        sDirEntry = sDirEntry.Substring(lPos, lPos2 - lPos - 1)
                        SysFile_GetSize = AccVb_String2Int32(sDirEntry)
                        Exit Function
                    End If
                End If
            End If
        End If

        SysFile_GetSize = 0
    End Function

    ''' <summary>
    ''' With no name given and no current file, returns False without calling the library; otherwise
    ''' returns whether SystemFileClose gave a nonzero result.
    ''' </summary>
    Public Function SysFile_Fclose(Optional sFileName As String = "") As Boolean

        If Len(sFileName) = 0 Then
            sFileName = m_sCurrentFileName
        End If
        If Len(sFileName) Then
            SysFile_Fclose = SystemFileClose(sFileName) <> 0
        Else
            SysFile_Fclose = False
        End If
    End Function

    ''' <summary>
    ''' Closes the file before deleting it. An empty name returns False and touches neither the
    ''' library nor the current file.
    ''' </summary>
    Public Function SysFile_Delete(ByVal sFileName As String) As Boolean

        If Len(sFileName) Then
            SysFile_Fclose(sFileName)
            SysFile_Delete = SystemFileDelete(sFileName) <> 0
        Else
            SysFile_Delete = False
        End If
    End Function

    ''' <summary>
    ''' The native call returns the count of characters used, and Left keeps only those from the 1
    ''' MiB buffer.
    ''' </summary>
    Public Function SysFile_GetList(sPath As String, Optional bRecursiv As Boolean = False) As String
        Dim sDirEntries As String = New String(CChar(vbNullChar), SYSFILEDIRLEN)
        Dim ret As Integer

        ret = SystemFileGetList(sPath, bRecursiv, sDirEntries, Len(sDirEntries))
        SysFile_GetList = AccVb_ConvertCStringToVBString(Left(sDirEntries, ret))
    End Function

    ''' <summary>
    ''' Closes the current file, if one was set, when the object is disposed.
    ''' </summary>
    Private Sub cSysFile_evDispose() Handles MyBase.evDispose

        ' Close all opened files:
        SysFile_Fclose()
    End Sub

    ''' <summary>
    ''' For a 150,000-character string, the chunks are 65,536, 65,536 and 18,928, each appended at
    ''' the end, and the result is their summed counts. Empty data with bNew only deletes the file
    ''' and returns 0.
    ''' </summary>
    Private Function WriteSysFile(ByVal sData As String, ByVal sFileName As String, ByVal bNew As Boolean) As Integer
        Dim sToWrite As String
        Dim iWritten As Integer

        sFileName = CheckFilename(sFileName)
        If bNew Then SystemFileDelete(sFileName)
        Do While Len(sData)
            sToWrite = Left$(sData, SYSFILEBUFLEN)
            sData = Mid$(sData, SYSFILEBUFLEN + 1)
            iWritten = iWritten + SystemFileWrite(sFileName, sToWrite, Len(sToWrite), 0, FILE_OFFSET_FLAG.eFileEnd)
        Loop
        WriteSysFile = iWritten
    End Function

    ''' <summary>
    ''' Reads chunks at m_lReadPtr, which advances by each returned count. The loop ends when a read
    ''' returns fewer characters than requested or lMaxLen is reached. With lMaxLen 100,000, the
    ''' first read gets 65,536, the buffer then shrinks to 34,464, and the loop stops at 100,000.
    ''' </summary>
    Private Function ReadSysFile(sFileName As String, bFromStart As Boolean, Optional ByRef lMaxLen As Integer = 0) As String
        Dim sbRet As StringBuilder = New StringBuilder()
        Dim sToRead As String
        Dim iRetLen As Integer
        Dim iRet As Integer

        sFileName = CheckFilename(sFileName)
        If bFromStart Then m_lReadPtr = 0

        sToRead = New String(CChar(vbNullChar), SYSFILEBUFLEN)
        Do
            If lMaxLen > 0 Then
                Dim lTmpLen As Integer

                lTmpLen = lMaxLen - iRetLen
                If Len(sToRead) > lTmpLen Then sToRead = New String(CChar(vbNullChar), lTmpLen)
            End If
            iRet = SystemFileRead(sFileName, sToRead, Len(sToRead), m_lReadPtr, FILE_OFFSET_FLAG.eFileBegin)
            m_lReadPtr += iRet
            sbRet.Append(Left$(sToRead, iRet))
            iRetLen = iRetLen + iRet
        Loop While iRet = Len(sToRead) And If(lMaxLen > 0, iRetLen < lMaxLen, True)

        Return sbRet.ToString
    End Function

    ''' <summary>
    ''' An empty name returns the current name, which may itself be empty. A new name resets the
    ''' read offset and closes the previous file before it becomes current.
    ''' </summary>
    Private Function CheckFilename(ByVal sFileName As String) As String

        If Len(sFileName) Then
            If m_sCurrentFileName <> sFileName Then
                m_lReadPtr = 0
                If Len(m_sCurrentFileName) Then
                    ' File has changed -> close old one:
                    SysFile_Fclose(m_sCurrentFileName)
                End If
            End If
            m_sCurrentFileName = sFileName
        End If
        CheckFilename = m_sCurrentFileName
    End Function

End Class
