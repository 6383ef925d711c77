' Stand-in for the maker's base library AccVbLib: the log manager with its log window. Entries of
' the types 0 to 17 that are checked in the selection list go to the log file and the window.
Imports System.IO

Namespace AccVbLib.Interfaces
    Public Interface ILogger
        Enum eLogLevel
            LOGLEVEL_VERBOSE = cLogMgr.eLogMsgType.Verbose
            LOGLEVEL_DETAILED = cLogMgr.eLogMsgType.Detailed
        End Enum
    End Interface
End Namespace

Namespace AccVbLib

    Public Class cLogMgr

        ''' <summary>
        ''' The numeric log types.
        ''' </summary>
        Public Enum eLogMsgType
            Always = 0
            FlowTracking = 1
            Warnings = 2
            Errors = 3
            Info = 4
            Verbose = 5
            Detailed = 7
            Fatal = 17
        End Enum
        Public Const LogTypeCount As Integer = 18

        Public Event evWriteLogFile(ByRef sLogEntry As String, ByRef sLogFilePathName As String, ByRef bProcessed As Boolean, ByRef bSuccess As Boolean)

        Private m_clbSelection As CheckedListBox
        Private m_sLogPath As String = ""
        Private ReadOnly m_lsRecent As New List(Of String)
        Private Const cnstRecentEntries As Integer = 500

        ''' <summary>
        ''' The check list selects the types that are logged.
        ''' </summary>
        Public Sub InitLogMgr(ByVal oOwner As Object, ByVal clbLogSelection As CheckedListBox, ByVal ParamArray aoReserved() As Object)
            m_clbSelection = clbLogSelection
        End Sub

        ''' <summary>
        ''' sLogPath is relative to the program's folder: "log\App_PC" writes log\App_PC_yyyyMMdd.log.
        ''' </summary>
        Public Sub SetLogPathes(ByVal sLogPath As String, ByVal sBackupPath As String, ByVal sErrorPath As String)
            m_sLogPath = sLogPath
        End Sub

        Public ReadOnly Property LogFilePathName As String
            Get
                If Len(m_sLogPath) = 0 Then Return ""
                Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, m_sLogPath.Replace("\"c, Path.DirectorySeparatorChar)) & "_" & Now.ToString("yyyyMMdd") & ".log"
            End Get
        End Property

        Public Function RecentEntries() As String()
            SyncLock m_lsRecent
                Return m_lsRecent.ToArray
            End SyncLock
        End Function

        Public Sub LogMsg(ByVal sender As Object, ByVal sText As String, ByVal iType As Integer)
            If m_clbSelection IsNot Nothing AndAlso iType >= 0 AndAlso iType < m_clbSelection.Items.Count Then
                If Not m_clbSelection.GetItemChecked(iType) Then Exit Sub
            End If
            Dim sSender As String = If(TypeOf sender Is String, CStr(sender), If(sender Is Nothing, "", sender.GetType.Name))
            Dim sEntry As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " [" & iType & "] " & sSender & ": " & sText
            SyncLock m_lsRecent
                m_lsRecent.Add(sEntry)
                If m_lsRecent.Count > cnstRecentEntries Then m_lsRecent.RemoveAt(0)
                Dim sFile As String = LogFilePathName
                If Len(sFile) = 0 Then Exit Sub
                Dim bProcessed As Boolean = False
                Dim bSuccess As Boolean = True
                RaiseEvent evWriteLogFile(sEntry, sFile, bProcessed, bSuccess)
                If bProcessed Then Exit Sub
                Try
                    Directory.CreateDirectory(Path.GetDirectoryName(sFile))
                    File.AppendAllText(sFile, sEntry & vbCrLf)
                Catch ex As Exception
                    TempLogging("cLogMgr", "Can not write '" & sFile & "': " & ex.Message)
                End Try
            End SyncLock
        End Sub

        ''' <summary>
        ''' Writes to a log file in the temp folder, for times when the log manager cannot.
        ''' </summary>
        Public Sub TempLogging(ByVal sModule As String, ByVal sText As String)
            Try
                File.AppendAllText(Path.Combine(Path.GetTempPath, AccVb_GetAppName() & "_TempLog.txt"),
                                   Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & sModule & ": " & sText & vbCrLf)
            Catch
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' The log window: the type selection and the recent entries.
    ''' </summary>
    Public Class frmLogWindow
        Inherits frmToolWindow

        Public clbLogSelection As New CheckedListBox With {.Dock = DockStyle.Left, .Width = 150, .CheckOnClick = True}
        Public tbLog As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .WordWrap = False}

        Public Sub New()
            Text = " Log"
            Width = 700 : Height = 400
            For i As Integer = 0 To cLogMgr.LogTypeCount - 1
                clbLogSelection.Items.Add(i & " " & If(IsNumeric(CType(i, cLogMgr.eLogMsgType).ToString), "", CType(i, cLogMgr.eLogMsgType).ToString), True)
            Next
            Controls.Add(tbLog)
            Controls.Add(clbLogSelection)
        End Sub

        Protected Overrides Sub RefreshContent()
            Dim sText As String = Join(LogMgr.RecentEntries, vbCrLf)
            If tbLog.Text <> sText Then tbLog.Text = sText : tbLog.SelectionStart = sText.Length : tbLog.ScrollToCaret()
        End Sub
    End Class

End Namespace
