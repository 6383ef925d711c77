Imports AccVbLib.AccVbLib
Imports System.Text
Imports System.IO
Imports AccCsLib

''' <summary>
''' Status window that resolves, creates and attaches the data folders for each path index. Each
''' stored PathDir holds one or more roots separated by '|'.
''' </summary>
Public Class frmDynDir

    '----------------------------------------------------------------------------------------------
    ' Global definitions
    '----------------------------------------------------------------------------------------------
    Private Const cnstDdm As String = "Dynamic Directory Management (DDM)"
    Private m_sCfgFileName As String = "DirStruct"
    Private m_sCfgFileExtension As String = "txt"
    Private m_sPathCfgFilePath As String = ""
    Private m_asPathesCfg As String()
    ''' <summary>
    ''' Indexed by the caller's lPathIdx. Gaps are filled with empty entries.
    ''' </summary>
    Private ReadOnly m_loPathData As New List(Of strucPathData)
    Private m_iMultiFileAccess As Integer = 1
    ''' <summary>
    ''' Letters seen while not ready, to be attached by RefreshNetUse.
    ''' </summary>
    Private ReadOnly m_sbUsedDriveLetters As New StringBuilder
    ''' <summary>
    ''' Letters whose drive was found ready. These are never attached again.
    ''' </summary>
    Private ReadOnly m_sbConnectedDriveLetters As New StringBuilder
    Private m_bInitialized As Boolean = False
    ''' <summary>
    ''' Cleared by Init when no configuration file exists.
    ''' </summary>
    Private m_bPathesCfgFileFound As Boolean = True

    Friend Structure strucPathData
        Friend PathId As String
        Friend PathDir As String
        Friend Description As String
        Friend DirChangeMode As DIR_CHANGE_MODE

        Friend Sub New(ByVal sPathId As String, ByVal sPathDir As String, ByVal sDescription As String,
                       ByVal eDirChangeMode As DIR_CHANGE_MODE)
            Me.PathId = sPathId
            Me.PathDir = sPathDir
            Me.Description = sDescription
            Me.DirChangeMode = eDirChangeMode
        End Sub
    End Structure

    ''' -------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Set the name of the path configuration file. Calling this method is optional.
    ''' Defaults to DirStruct_&lt;AppComponent&gt;.txt.
    ''' The filename must be without path! It will be located in the applications installation
    ''' folder or it will be search in this folder and in the current folder.
    ''' </summary>
    ''' 
    ''' <param name="sCfgFileName">
    ''' New base name (without extension) of the configuration file containing the
    ''' directory pathes.
    ''' </param>
    ''' -------------------------------------------------------------------------------------------
    Public Sub SetCfgFileName(ByVal sCfgFileName As String)
        ' Init builds the file path from the name once, so a later change would have no effect.
        If m_bInitialized Then
            AccVb_AppError(cnstDdm, "DynDir.SetCfgFileName() is only allowed " &
                             "before first call of method DynDir.SetPath().")
            Return
        End If
        Dim sFilenameFromCommandLine As String =
                AccVb_CmdLineArgs.GetValue("pathes.cfg", "")
        ' A value given on the command line as "pathes.cfg" overrides the argument.
        If Len(sFilenameFromCommandLine) Then
            sCfgFileName = sFilenameFromCommandLine
        End If
        ' Mid(…, 2) drops the leading dot. "Paths.cfg" gives base "Paths" and extension "cfg". An
        ' empty part keeps the current default.
        Dim sExt As String = Mid(Path.GetExtension(sCfgFileName), 2)
        sCfgFileName = Path.GetFileNameWithoutExtension(sCfgFileName)
        If Len(sCfgFileName) Then m_sCfgFileName = sCfgFileName
        If Len(sExt) Then m_sCfgFileExtension = sExt
    End Sub
    ''' -------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Calculate pathes from input parameters, if pathes.cfg file not present : Generate it.
    ''' </summary>
    ''' 
    ''' <param name="lPathIdx">Index of the path that should be calculated</param>
    ''' <param name="sPathId">Identifier of the path that should be calculated</param>
    ''' <param name="sPathDirDefault">Base directory of the specified path</param>
    ''' <param name="sDescription">A descriptive text for the path you want to generate.</param>
    ''' 
    ''' <remarks>
    ''' From the input parameters and the parameters of the path.cfg file the real pathes are
    ''' automatically calculated (evaluate pathid, pathdir and machine, username from path.cfg file).<br/>
    ''' Format of path.cfg file :
    ''' For each path to be calculated you have to define in your path.cfg file a line of style ([MACHINE.USER]
    ''' is optional) :
    ''' [MACHINE.USER]PATHID=PATHDIR
    ''' 
    ''' Also it is possible to specify a description for a path in the path configuration file:
    ''' [MACHINE.USER]PATHID:Description text of this path PATHID=PATHDIR<br/>
    ''' This text is shown in the context menue over the symbol of this path when the
    ''' mouse is moved over this path symbol.<br/>
    ''' 
    ''' PATHID should be one of your entries of the enum type FILE_TYPE or DIR_INDEX_FOLDER and
    ''' defines the pathtype which is calculated. PATHDIR is a pathexpression for this pathid of the
    ''' following type: 
    ''' 1.  DRIVE:\PATHEXPR[\PATHEXPR]..., if you want to assign the whole path with fixed
    '''     drive ident (absolute path)<br/>
    ''' 2.  DRIVE:, if you want to assign only the dirve ident and the "default" base path (absolute path)<br/>
    ''' 3.  :\PATHEXPR[\PATHEXPR]..., if you want to assign only the rest of the path, so only the
    '''     default drive ident of the current executable should be used (absolute path)<br/>
    ''' 4.  PATHEXPR[\PATHEXPR]..., same like 3 (absolute path)<br/>
    ''' 5.  PATHEXPR[\PATHEXPR]..., if you want to assign a path relative to the default base path
    '''     (relative path)<br/>
    ''' 6.  PATHEXPR[\PATHEXPR]..., if you want to assign a relative path to the default drive
    '''     (relative path)<br/>
    ''' 7.  .\PATHEXPR[\PATHEXPR]..., if you want to assign a relative path and want to force AFM to
    '''     detect this path as relative (relative path)<br/>
    ''' 
    ''' PATHEXPR can consist of constant and dynamic parts. If different dynamic parts are given
    ''' and the dynamic part is automatically evaluated (see point 4, 5, 6 or 7) then the dynamic
    ''' parts are concatinated in the same order as in the appearance in the path expression. If
    ''' only one dynamic part is present (like in case 4, 5 or 6), than the dynamic part is only
    ''' evaluated, if an valid directory with this name can be found in all concatination steps.
    ''' PATHEXR should also be one of your entries of the enum type DIR_INDEX_FOLDER. For each path type
    ''' defined by you can be defined more than one path. Enclose all directory pathes which should
    ''' be concatinated with | (ASCII 124). Then the first path with hightest priority should be
    ''' att the left end.
    ''' 
    ''' If a network path should be assigned a UNC drive name should be used as start point. AFM
    ''' applications assumes that every UNC drive has been mapped (net use) to a normal logical
    ''' drive name. So for every UNC drive name you have specified in the applications path.cnf
    ''' file a drive entry has to be present.<br/>
    ''' If a configuration entry in the path.cfg file cannot be found for a path type in genral or a
    ''' path is not valid, then AFM performs a termination of the current transaction.
    ''' </remarks>
    '''-------------------------------------------------------------------------------------------------
    Public Sub SetPath(ByVal lPathIdx As Integer,
                      ByVal sPathId As String,
                      ByVal sPathDirDefault As String, ByVal sDescription As String,
                      ByVal eDirChangeMode As DIR_CHANGE_MODE
                      )

        ' The form serves as a status window while paths are resolved, and it is hidden again at
        ' the end of SetPath.
        MyBase.Left = 20 : MyBase.Top = 50
        MyBase.Show()
        If Not m_bInitialized Then Init()

        rtb.Text = " Calculate pathes for " & sPathId & " ..."
        Me.Refresh()
        '-----------------------------------------------------------------------------
        '   Check if pathid is defined in the current configuration file.
        '   It is not necessary that the path directories defined in the configuration
        '   file are really present, but the message must be given.
        '-----------------------------------------------------------------------------
        Dim bFound As Boolean = False
        Dim sPathDir As String = sPathDirDefault
        If m_bPathesCfgFileFound Then
            For Each sPath As String In m_asPathesCfg
                Dim lEqualSignIdx As Integer
                lEqualSignIdx = InStr(sPath, "=")
                If lEqualSignIdx Then
                    ' InStr is 1-based, so for "data=D:\x" it returns 5. Substring(0, 4) gives
                    ' "data" and Mid(…, 6) gives "D:\x". The path id before the first '=' is
                    ' compared case-insensitively, and the first matching line wins. A line with
                    ' "[MACHINE.USER]" before the path id is for that machine and user only, and a
                    ' ":Description" after the path id is not part of it.
                    Dim sTmpPathId As String = sPath.Substring(0, lEqualSignIdx - 1)
                    Dim lBracketIdx As Integer = If(sTmpPathId.StartsWith("["), InStr(sTmpPathId, "]"), 0)
                    If lBracketIdx AndAlso Mid(sTmpPathId, 2, lBracketIdx - 2).ToLower <> (Environment.MachineName & "." & Environment.UserName).ToLower Then Continue For
                    sTmpPathId = Split(Mid(sTmpPathId, lBracketIdx + 1), ":")(0)
                    If sTmpPathId.ToLower = sPathId.ToLower Then
                        sPathDir = Mid(sPath, lEqualSignIdx + 1)
                        bFound = True
                        Exit For
                    End If
                End If
            Next
        End If
        ' With no matching entry, sPathDir stays at sPathDirDefault, and that default is appended
        ' to the configuration file for later runs.
        If Not bFound Then
            Try
                Dim swPathCfg As StreamWriter = Nothing
                ' Create a textfile in the installation directory if pathes.cfg doesn't exist.
                If Not File.Exists(m_sPathCfgFilePath) Then
                    ' A newly created file keeps the same writer open for the entry. The header
                    ' has no line break, so the entry is prefixed with vbCrLf to start on its own
                    ' line.
                    swPathCfg = File.CreateText(m_sPathCfgFilePath)
                    Dim sText As String = "This file defines the directory pathes, where '" _
                                     & AccVb_AppFamily & "' loads and stores its data:"
                    swPathCfg.Write(sText)
                    LogMgr.LogMsg(Me, "Dynamic Directory Management (DDM): Create missing path configuration file '" _
                                     & m_sPathCfgFilePath & "'", LOG_MSG_LEVEL.ALWAYS)
                End If
                ' Reopen pathes.cfg file for appending a new pathid with its default path.
                If swPathCfg Is Nothing Then swPathCfg = File.AppendText(m_sPathCfgFilePath)
                If Not swPathCfg Is Nothing Then
                    ' The key is written in lower case. Lookup ignores case, so this entry matches
                    ' on the next start.
                    Dim sText As String = sPathId.ToLower & "=" & sPathDirDefault
                    swPathCfg.Write(vbCrLf & sText)
                    LogMgr.LogMsg(Me, "Dynamic Directory Management (DDM): Add missing " &
                                  "path configuration entry in '" & m_sPathCfgFilePath & "': " & sText,
                                  LOG_MSG_LEVEL.ALWAYS)
                    swPathCfg.Close()
                    swPathCfg.Dispose()
                End If
            Catch ex As Exception
                ' A write failure is only reported. Path processing continues with the default
                ' directory.
                AccVb_Msg(Me, MSGLEVEL.MSGLEVEL_ERR, cnstDdm, "Can not create or open file '" &
                      m_sPathCfgFilePath & "'. " & ex.Message)
            End Try
        End If
        '-----------------------------------------------------------------------------
        '   Find the net drives present in sPathDir and check whether they can
        '   be made accessible via automatic attach process (trial for attach, check pathes).
        '-----------------------------------------------------------------------------
        Dim asPath() As String = Split(sPathDir, "|")
        sPathDir = ""

        For Each sPath As String In asPath
            ' Empty segments, such as from "a||b" or a trailing '|', are skipped.
            If Len(sPath) Then
                ' Check if path expression is an absolute path, if yes, check if it is
                ' a network path that needs to be attached (mapped to a drive letter):
                Dim sDrive As String = Nothing
                'pathes like "C:\Path...

                If Mid(sPath, 2, 1) = ":" Then
                    ' Any path whose second character is ':' counts as a drive path, including
                    ' "D:" and "D:foo".
                    sDrive = UCase(sPath.Substring(0, 1))
                    CheckDrive(sDrive)
                End If
                'pathes like D: or D:foo or D:\foo
                If Len(sDrive) Then
                    ' No action will be taken - The user can specify explicitely D: without
                    ' any subpath; the subpath can be evaluated dynamically and appended automatically!
                Else
                    ' No drive letter is given:
                    If Len(sPath) > 1 Then
                        ' UNC paths ("\\server\...") are kept. ":\..." takes the drive of the
                        ' installation directory. Other paths without a drive letter become
                        ' relative to the installation directory. A one-character path is left
                        ' unchanged because Substring(0, 2) needs two characters.
                        If sPath.Substring(0, 2) = ":\" Then
                            sPath = Path.GetPathRoot(My.Application.Info.DirectoryPath) & sPath.Substring(2)
                        ElseIf sPath.Substring(0, 2) <> "\\" Then
                            ' Path expression is not absolute: Prepend the default base path:
                            sPath = My.Application.Info.DirectoryPath & "\" & sPath
                        End If
                    End If
                End If
                AccVb_AddBackslash(sPath)
                ' Pathes containing '..\' are calculated relative to the Application Base-Path!
                AccVb_CutDoubleDotDirs(sPath)
                ' Only drives that CheckDrive did not find ready are attached. Ready drives are
                ' already in m_sbConnectedDriveLetters.
                If Len(sDrive) = 1 AndAlso InStr(m_sbConnectedDriveLetters.ToString, sDrive) = 0 Then
                    NetUse(sDrive)
                End If
                rtb.Text = " Testing Path '" & sPath & "' ..."
                Me.Refresh()
                '-----------------------------------------------------
                ' Check, if specified path exists and can be accessed
                '-----------------------------------------------------
                ' If path does not exist, create it:
                Try
                    ' CreateDirectory also creates any missing parent folders. A failure goes
                    ' through DynDirError step 1.
                    If Not Directory.Exists(sPath) Then
                        Directory.CreateDirectory(sPath)
                    End If
                Catch ex As Exception
                    DynDirError(1, "DynDir.SetPath failed: Can not access path " & sPath,
                                "Could not open or create directory" & vbLf & vbLf & vbTab & sPath &
                                "," & vbLf & vbLf & "but it is neccessary for full operation of this software.",
                                "Please check all directory pathes and network connections" &
                                vbLf &
                                "and the settings in the file '" &
                                m_sPathCfgFilePath & "'." & vbLf &
                                "Then please start this software again!")
                End Try
                ' give a warning with hints if path contains white spaces
                If InStr(sPath, " ") Then
                    AccVb_Msg(Me, MSGLEVEL.MSGLEVEL_WARNING, cnstDdm, "WARNING:" & vbLf & vbLf &
                             "Please avoid any white spaces in path expressions like" & vbLf & vbLf &
                             "   '" & sPath & "'" & vbLf & vbLf & "With such pathes malfunction " &
                             "of this software is possible!")
                End If
                sPathDir &= sPath & "|"
            End If
        Next
        ' Removes the '|' left after the last root, giving for example "C:\a\|D:\b\".
        If sPathDir.EndsWith("|") Then sPathDir = sPathDir.Substring(0, Len(sPathDir) - 1)

        'Ensure that in the m_loPathData list all indizes upto the current index are present.
        'Insert empty list items for all missing indizes. 
        Dim lCnt As Integer = m_loPathData.Count
        ' Pads the list so that index lPathIdx exists. For example, with 2 entries and lPathIdx 4,
        ' entries 2, 3 and 4 are added as empty items and entry 4 is then overwritten. If the
        ' index already exists, the loop does not run and the entry is replaced.
        For i As Integer = lCnt To lPathIdx
            m_loPathData.Add(New strucPathData("", "", "", DIR_CHANGE_MODE.DCM_FREE))
        Next
        m_loPathData(lPathIdx) = New strucPathData(sPathId, sPathDir, sDescription, eDirChangeMode)

        Me.Hide()
    End Sub


    Public Function SetMultiFileAccess(lMultiFileAccess As Integer) As String
        If Not m_bInitialized Then AccVb_AppError(cnstDdm, "SetMultiFileAccess was called before SetPath")
        Dim sbPathData As New StringBuilder
        m_iMultiFileAccess = AccVb_Range(lMultiFileAccess, 1, 99)
        For Each oPathData As strucPathData In m_loPathData
            sbPathData.Append(oPathData.PathId & "=" & oPathData.PathDir & ControlChars.NewLine)
            Dim ispl() As String = Split(oPathData.PathDir, "|")
            ' Warns once per path type that has more parallel roots than licensed, and never in
            ' silent mode. A padding entry splits into one element.
            If (ispl.Length > m_iMultiFileAccess) AndAlso AccVb_SilentMode = False Then
                MsgBox("Sie haben für den Verzeichnistyp '" & oPathData.PathId &
                       "' insgesamt " & ispl.Length & " parallele Pfade angegeben." & vbLf &
                       "Sie haben aber nur eine Lizenz für " & m_iMultiFileAccess & " mal paralleles " &
                       "Speichern." & vbLf & vbLf & "Lassen Sie bitte Ihre Lizenz entsprechend" &
                       " erweitern!",,
                   AccVb_GetAppName() & " - DynDir: MultiFileAccess")
            End If
        Next
        ' The result has the form "MultiFileAccess=2" followed by one "id=root|root" line per
        ' entry. Padding entries appear as "=".
        SetMultiFileAccess = "MultiFileAccess=" & m_iMultiFileAccess & ControlChars.NewLine &
                                         sbPathData.ToString()
    End Function

    ' -----------------------------------------------------------------------------------------
    ' GetMulPath() :    This has almost the same functionality as the overloaded GetMulPath().
    '                   This GetMulPath() retrieves the possible source pathes from the pathidx
    '                   specified with lIdx, the other takes the source pathes from the pathlist
    '                   given to the function.
    ' -----------------------------------------------------------------------------------------
    Public Function GetMulPath(ByVal lPathIdx As Integer, Optional ByVal sSubPath As String = "") As String
        If Not m_bInitialized Then AccVb_AppError(cnstDdm, "GetMulPath was called before SetPath") : Return ""
        ' Returns "" for an index beyond the list. Other invalid indexes fall into the Catch
        ' below.
        If lPathIdx >= m_loPathData.Count Then AccVb_AppError(cnstDdm, "DynDir.GetMulPath(" & lPathIdx &
                ") failed: m_loPathData() has only " & m_loPathData.Count & " entries.") : Return ""
        Try
            Dim saPath() As String = Split(m_loPathData(lPathIdx).PathDir, "|")
            ' The number of roots is limited to the licensed count. For example, roots
            ' "C:\a\|D:\b\|E:\c\" with a licence of 2 and sub path "x\" give "C:\a\x\|D:\b\x\".
            Return GetMulPath(saPath, sSubPath, m_iMultiFileAccess)
        Catch ex As Exception
            AccVb_AppError(cnstDdm, "GetMulPath: Path with index " & lPathIdx &
                           " is not defined." & ControlChars.Cr &
                           "m_loPathData.Count=" & m_loPathData.Count & ControlChars.Cr & ControlChars.Cr &
                           ex.ToString)
        End Try
    End Function

    ' -----------------------------------------------------------------------------------------
    ' GetMulPath() :    This has almost the same functionality as the overloaded GetMulPath().
    '                   This GetMulPath() retrieves the possible source pathes from the pathlist
    '                   specified with saPath, the other takes the source pathes from passing
    '                   lPathId and retrieveing the pathlist from m_loPathData.
    ' -----------------------------------------------------------------------------------------
    Public Function GetMulPath(ByVal asPath() As String, ByVal sSubPath As String,
                               Optional ByVal iMaxPathCnt As Integer = 0) As String
        Dim sbMulPath As New System.Text.StringBuilder
        Dim iPathCnt As Integer = asPath.Length
        ' An iMaxPathCnt of 0 means no limit. Otherwise only the first iMaxPathCnt entries are
        ' looked at.
        If iMaxPathCnt Then iPathCnt = Math.Min(iPathCnt, iMaxPathCnt)
        For i As Integer = 0 To iPathCnt - 1
            ' Empty entries add neither a separator nor a path, but they still count toward the
            ' limit.
            If Len(asPath(i)) Then
                If Len(sbMulPath.ToString) Then sbMulPath.Append("|")
                ' sSubPath is appended with no separator, so each root must already end with a
                ' backslash.
                sbMulPath.Append(asPath(i) & sSubPath)
            End If
        Next
        Return sbMulPath.ToString
    End Function

    ''' -------------------------------------------------------------------------------------------
    ''' <summary>Get the specified single root directory path</summary>
    ''' <remarks>This method uses the first specified root for the directory</remarks>
    ''' <param name="lPathIdx">Index of the path, for which the root directory should be retrieved.</param>
    ''' <returns>First specified root directory for the path</returns>
    ''' -------------------------------------------------------------------------------------------
    Public Function GetDirPath(ByVal lPathIdx As Integer) As String
        If Not m_bInitialized Then AccVb_AppError(cnstDdm, "GetDirPath was called before SetPath") : Return ""
        If lPathIdx >= m_loPathData.Count Then AccVb_AppError(cnstDdm, "DynDir.GetDirPath(" & lPathIdx &
            ") failed: m_loPathData() has only " & m_loPathData.Count & " entries.") : Return ""
        Dim sDirPath As String = ""
        Try
            sDirPath = m_loPathData(lPathIdx).PathDir
            ' Returns the text before the first '|', or the whole string when there is only one
            ' root. Padding entries give "".
            Dim lPos As Integer = InStr(1, sDirPath, "|")
            If lPos > 0 Then
                sDirPath = sDirPath.Substring(0, lPos - 1)
            End If
        Catch ex As Exception
            AccVb_AppError(cnstDdm, "GetDirPath: Path with index " & lPathIdx & " is not defined." &
                           ControlChars.Cr &
                           "m_PathData.Count=" & m_loPathData.Count & ControlChars.Cr & ControlChars.Cr &
                           ex.ToString)
        End Try
        Return sDirPath
    End Function

    Public Sub UpdatePathDescription(ByVal lPathIdx As Integer, ByVal sDescription As String)
        Try
            ' strucPathData is a value type, so the list item is copied out, changed and written
            ' back; assigning to m_loPathData(lPathIdx).Description directly would not change the
            ' stored item.
            Dim tmp As strucPathData = m_loPathData(lPathIdx)
            tmp.Description = sDescription
            m_loPathData(lPathIdx) = tmp
        Catch ex As Exception
            AccVb_AppError(cnstDdm, "UpdatePathDescription: Path with index " & lPathIdx & " is not defined." &
                           ControlChars.Cr &
                           "m_PathData.Count=" & m_loPathData.Count & ControlChars.Cr & ControlChars.Cr &
                           ex.ToString)
        End Try
    End Sub

    Public Sub RefreshNetUse()
        ' Letters recorded by CheckDrive while their drive was not ready. A letter can occur more
        ' than once because it is appended on each such check.
        Dim sDriveLetters As String = m_sbUsedDriveLetters.ToString
        For i As Integer = 0 To sDriveLetters.Length - 1
            Dim cDriveLetter As Char = sDriveLetters(i)
            NetUse(cDriveLetter)
        Next
    End Sub

    Friend ReadOnly Property PathCfgFilePath As String
        Get
            Return m_sPathCfgFilePath
        End Get
    End Property

    ''' <summary>
    ''' Returns the live list, so changes made by callers affect the stored paths.
    ''' </summary>
    Friend ReadOnly Property PathData As List(Of strucPathData)
        Get
            Return m_loPathData
        End Get
    End Property

    Private Sub Me_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = " Melnorel Dynamic Directory Management " &
                  "(DDM) for " & AccVb_GetAppName()
    End Sub

    Private Sub Init()
        ' Set first, so SetCfgFileName is refused from here on even if the steps below report
        ' errors.
        m_bInitialized = True
        ' a) Find the configuration file name and set its path to the default  path extend the default path
        '    by the current path list defined in the DDM configuration file.
        rtb.Text = " Initialise: Find suitable path configuration file ..."
        Me.Refresh()
        ' A missing AppComponent is reported, but the file lookup still runs with an empty
        ' component part.
        If Len(AccVb_AppComponent) = 0 Then
            AccVb_AppError(cnstDdm, "Init: AppComponent must be specified before DDM can be used!")
        End If
        ' A component-specific file such as "<installdir>\DirStruct_<AppComponent>.txt" is
        ' preferred, with "<installdir>\DirStruct.txt" as the fallback. If neither exists, the
        ' path stays on the fallback, so SetPath creates that file.
        m_sPathCfgFilePath = My.Application.Info.DirectoryPath & "\" & m_sCfgFileName & "_" & AccVb_AppComponent & "." & m_sCfgFileExtension
        If Not File.Exists(m_sPathCfgFilePath) Then
            m_sPathCfgFilePath = My.Application.Info.DirectoryPath & "\" & m_sCfgFileName & "." & m_sCfgFileExtension
            If Not FileIO.FileSystem.GetFileInfo(m_sPathCfgFilePath).Exists Then
                ' m_asPathesCfg stays Nothing here. SetPath checks this flag before iterating it.
                m_bPathesCfgFileFound = False
            End If
        End If
        rtb.Text = " Initialise: Load path configuration file ..."
        Me.Refresh()
        If m_bPathesCfgFileFound Then
            Dim sPathesCfg As String = AccVb_LoadStringFromFile(m_sPathCfgFilePath, , True)
            LogMgr.LogMsg(Me, vbCrLf & sPathesCfg, LOG_MSG_LEVEL.ALWAYS)
            ' Lines are split on CRLF only, which matches the separator SetPath writes.
            m_asPathesCfg = Split(sPathesCfg, vbCrLf)
        End If
    End Sub

    '---------------------------------------------------------------------------------------------------
    ' If the drive sDrive is network, this method logs the state of the drive.
    '---------------------------------------------------------------------------------------------------
    Private Function CheckDrive(sDriveLetter As String) As Boolean
        '-------------------------------------------------------
        ' A network drive is only be accessible after declaring
        ' with the net use command.
        '-------------------------------------------------------
        Try
            If Len(sDriveLetter) <> 1 Then
                LogMgr.LogMsg(Me, "DynDir.CheckDrive(" & sDriveLetter & "): Invalid drive letter length " &
                     Len(sDriveLetter), LOG_MSG_LEVEL.ERR)
                Return False
            End If
            sDriveLetter = UCase(sDriveLetter)
            rtb.Text = " Initialise: Check drive letter " & sDriveLetter & ":\..."
            Me.Refresh()
            Select Case sDriveLetter
                ' Compared after UCase, so only a single letter A to Z is accepted.
                Case "A" To "Z"
                    Dim osDrive As New IO.DriveInfo(sDriveLetter)
                    With osDrive
                        If .IsReady Then 'seemst that DriveInfo.Ready is true also when the drive is not
                            'directly accessible as it it usually the case with by net use connected drives,
                            'when the dirctory is not accessible. It is essential that in such a case false is returned
                            'by CheckDrive().
                            If Mid(.Name, 2, 1) = ":" Then
                                Dim s As String = .Name.Substring(0, 1)
                                If InStr(m_sbConnectedDriveLetters.ToString, s) = 0 Then m_sbConnectedDriveLetters.Append(s)
                                Return True
                            Else
                                'following line is called very frequently - maybe once for each path !!!
                                LogMgr.LogMsg(Me, "DynDir.CheckDrive(" & sDriveLetter &
                                  "): Drive is ready but returns unexpected name '" & .Name & "'", LOG_MSG_LEVEL.ERR)
                                Return False
                            End If
                        Else
                            ' Letters not yet connected are remembered so that RefreshNetUse can
                            ' attach them again.
                            If InStr(m_sbConnectedDriveLetters.ToString, sDriveLetter) = 0 Then
                                m_sbUsedDriveLetters.Append(sDriveLetter)
                            End If
                            LogMgr.LogMsg(Me, "DynDir.CheckDrive(" & sDriveLetter & "): Drive is not ready",
                                          LOG_MSG_LEVEL.ERR)
                            Return False
                        End If
                    End With

                Case Else
                    LogMgr.LogMsg(Me, "DynDir.CheckDrive(" & sDriveLetter & "): Invalid drive letter",
                                  LOG_MSG_LEVEL.ERR)
            End Select

            ' Reached only through Case Else.
            Return False
        Catch ex As Exception
            LogMgr.LogMsg(Me, "DynDir.CheckDrive(" & sDriveLetter & "): " & ex.Message, LOG_MSG_LEVEL.ERR)
            Return False
        End Try
    End Function

    Private Function NetUse(ByVal sDriveLetter As String) As Boolean
        ' Windows keeps the UNC path of a persistent mapped drive under HKCU\Network\<letter>,
        ' value RemotePath.
        Dim sRootKey As String = "HKEY_CURRENT_USER\Network\" & sDriveLetter
        Dim sKeyName As String = "RemotePath"
        Dim sUncPath As String
        Try
            sUncPath = AccVb_RegGetValue(sRootKey, sKeyName)
        Catch ex As Exception
            DynDirError(2, "DynDir attach " & sDriveLetter &
                        " failed: Can not read windows registry value " &
                        sRootKey & "\" & sKeyName,
                        "For drive '" & sDriveLetter & ":\' no path is defined in windows " &
                        "registry," & vbLf &
                        "but this software needs this drive for full operation.",
                        "Please check the network settings," & vbLf &
                        "the access rights to the windows registry for the current user," &
                        vbLf &
                        "and the settings in file '" &
                        m_sPathCfgFilePath & "'." & vbLf &
                        "Then please start this software again!")
            Return False
        End Try
        ' An empty registry value is only logged. It does not go through DynDirError, so the
        ' program does not terminate.
        If Len(sUncPath) = 0 Then
            LogMgr.LogMsg(Me, "DynDir.NetUse: No UNC path specified for drive letter " & sDriveLetter,
                          LOG_MSG_LEVEL.ERR)
            Return False
        Else
            Try
                LogMgr.LogMsg(Me, "DynDir.NetUse: Try to connect " & sDriveLetter & ":\ to " & sUncPath,
                              LOG_MSG_LEVEL.ALWAYS)
                ' Quotes are removed from the UNC path so that it stays one quoted argument, for
                ' example: use Z: "\\srv\share".
                Dim sParams As String = "use " & sDriveLetter & ": """ & sUncPath.Replace("""", "") & """"
                Dim p As New Process
                p.StartInfo.FileName = "net"
                p.StartInfo.Arguments = sParams
                p.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                rtb.Text = " Connecting " & sDriveLetter & ":\ to '" & sUncPath & "' ..."
                Me.Refresh()
                If p.Start() Then
                    ' Waits at most 30 seconds. After a timeout, the process is ended and the drive
                    ' is checked anyway.
                    If Not p.WaitForExit(30000) Then p.Kill() 'timeout of 30 sec if window server can not be contacted!
                    p.Dispose()
                    ' Success is decided by CheckDrive after the wait, not by the exit code of
                    ' net. On success CheckDrive also records the letter as connected.
                    If CheckDrive(sDriveLetter) Then
                        LogMgr.LogMsg(Me, "DynDir.NetUse: " & sDriveLetter & ":\ is connected to " &
                                      sUncPath, LOG_MSG_LEVEL.ALWAYS)
                        Return True
                    Else
                        DynDirError(3, "DynDir attach " & sDriveLetter &
                                       " failed: Couldn't connect drive " &
                                       sDriveLetter & ": to " & sUncPath,
                                   "The drive letter '" & sDriveLetter &
                                   ":' could not be connected to UNC path '" &
                                   sUncPath & "'," & vbLf &
                                   "but this software needs this drive for full operation.",
                                   "Please check the network settings," & vbLf &
                                   "and the settings in file '" &
                                   m_sPathCfgFilePath & "'." & vbLf &
                                   "Then please start this software again!")
                        Return False
                    End If
                Else
                    DynDirError(4, "DynDir attach " & sDriveLetter & " failed: " &
                                   "Can not start process for net use",
                               "On this PC the command 'net " & sParams & "'" & vbLf &
                               "could not be executed, but it is " &
                               "neccessary in oder to connect all drives which are " &
                               vbLf &
                               "neccessary for full operation of this software.",
                               "Please check your network and the user access right " &
                               "on this PC." & vbLf &
                               "Then please start this software again!")
                    Return False
                End If
            Catch ex As Exception
                DynDirError(5, "DynDir attach " & sDriveLetter & " failed: " & ex.ToString)
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' iStep (1 to 5) identifies the failing step in the log and in the message box title. The log
    ''' entry is always written and the box is suppressed in silent mode. The program terminates
    ''' unless the command-line value "ignoremissingdirs" is true.
    ''' </summary>
    Private Sub DynDirError(ByVal iStep As Integer, ByVal sErrShort As String,
                            Optional ByVal sErrLong As String = "",
                            Optional ByVal sAction As String = "")
        ' Without a long text, the message box shows the short text.
        If Len(sErrLong) = 0 Then sErrLong = sErrShort
        LogMgr.LogMsg(Me, "DynDir step " & iStep & ": error " & sErrShort, LOG_MSG_LEVEL.FATAL)
        If Not AccVb_SilentMode Then
            MsgBox(sErrLong & vbLf & vbLf & sAction,
                   MsgBoxStyle.Critical,
                   AccVb_GetAppName() & " - DynDir: Step " & iStep)
        End If
        If Not AccVb_String2Boolean(AccVb_CmdLineArgs.GetValue("ignoremissingdirs", "")) Then
            AccVb_Terminate(sErrShort)
        End If
    End Sub


End Class
