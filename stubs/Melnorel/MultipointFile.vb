' Stand-in for Melnorel.MultipointFile, the maker's asynchronous multi-location file library (a
' Windows DLL behind it, not to be had). It does the real file work on a worker thread, in the
' order sent, and raises each reply through the SynchronizationContext that was current when the
' object was made. The registration cannot be checked here: InitDll always refuses it.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

Namespace Melnorel

    Public Class MultipointFile
        Implements IDisposable

        Public Enum MPF_STATUS
            MPFS_FatalError = 0
            MPFS_Ok = 1
            MPFS_InvalidRegistration = 2
            MPFS_SyntaxError = 3
        End Enum

        ''' <summary>
        ''' A reply: "eno=n;evt=cmd;fil=path[;dst=path][;err=text][;fields];uda=user data", with
        ''' eno=0 on success.
        ''' </summary>
        Public Event MultipointFileEvent(ByVal sDescription As String, ByVal data As Object)

        Private ReadOnly m_oContext As SynchronizationContext = SynchronizationContext.Current
        Private ReadOnly m_oQueueLock As New Object
        Private m_tskLast As Tasks.Task = Tasks.Task.FromResult(0)
        Private m_sErr As String = ""
        Private m_bDisposed As Boolean = False

        ''' <summary>
        ''' The registration key cannot be checked here and none is made: always refused.
        ''' </summary>
        Public Shared Function InitDll(ByVal iQueueSize As UInteger, ByVal sRegistrationKey As String, ByVal sLogFile As String, ByRef sErrorText As String) As MPF_STATUS
            sErrorText = "Registration of the multipoint file access is invalid: the key cannot be checked"
            Return MPF_STATUS.MPFS_InvalidRegistration
        End Function

        Public Shared Sub CloseDll()
        End Sub

        Public Function GetErrorText() As String
            Return m_sErr
        End Function

        Public Function SendCommand(ByVal sCommand As String, Optional ByVal abyData As Byte() = Nothing) As MPF_STATUS
            Dim dicFields As Dictionary(Of String, String) = ParseCommand(sCommand)
            If dicFields Is Nothing Then Return MPF_STATUS.MPFS_SyntaxError
            Dim abyCopy() As Byte = If(abyData Is Nothing, New Byte() {}, DirectCast(abyData.Clone, Byte()))
            SyncLock m_oQueueLock
                m_tskLast = m_tskLast.ContinueWith(Sub(t) Execute(dicFields, abyCopy))
            End SyncLock
            Return MPF_STATUS.MPFS_Ok
        End Function

        Public Function SendCommand(ByVal sCommand As String, ByVal pData As IntPtr, ByVal iLength As Integer) As MPF_STATUS
            Dim aby(Math.Max(0, iLength) - 1) As Byte
            If pData <> IntPtr.Zero AndAlso iLength > 0 Then Marshal.Copy(pData, aby, 0, iLength)
            Return SendCommand(sCommand, aby)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            m_bDisposed = True
        End Sub

#Region "Commands"
        ''' <summary>
        ''' Splits "name=value;..." (quoted values may hold ';') and checks the command; a refusal
        ''' sets the error text and gives Nothing.
        ''' </summary>
        Private Function ParseCommand(ByVal sCommand As String) As Dictionary(Of String, String)
            Dim dicFields As New Dictionary(Of String, String)
            For Each sItem As String In SplitFields(sCommand)
                Dim iPos As Integer = sItem.IndexOf("="c)
                If iPos < 1 Then m_sErr = "Syntax error in '" & sItem & "'" : Return Nothing
                dicFields(sItem.Substring(0, iPos)) = sItem.Substring(iPos + 1)
            Next
            Dim sCmd As String = Nothing
            dicFields.TryGetValue("cmd", sCmd)
            If Array.IndexOf({"dfs", "dir", "wri", "rea", "cpy", "del"}, sCmd) < 0 Then m_sErr = "Unknown cmd '" & sCmd & "'" : Return Nothing
            If Not dicFields.ContainsKey("fil") OrElse dicFields("fil").Length = 0 Then m_sErr = "Missing fil" : Return Nothing
            If sCmd = "cpy" AndAlso (Not dicFields.ContainsKey("dst") OrElse dicFields("dst").Length = 0) Then m_sErr = "Missing dst" : Return Nothing
            Return dicFields
        End Function

        Private Shared Function SplitFields(ByVal s As String) As List(Of String)
            Dim lsItems As New List(Of String)
            Dim sb As New StringBuilder
            Dim bQuoted As Boolean = False
            For Each c As Char In s
                If c = """"c Then bQuoted = Not bQuoted
                If c = ";"c AndAlso Not bQuoted Then
                    lsItems.Add(sb.ToString) : sb.Clear()
                Else
                    sb.Append(c)
                End If
            Next
            If sb.Length Then lsItems.Add(sb.ToString)
            Return lsItems
        End Function

        ''' <summary>
        ''' The Windows DLL takes '\' paths; on this machine they are turned into the system's form.
        ''' </summary>
        Private Shared Function LocalPath(ByVal sPath As String) As String
            Return sPath.Trim.Replace("\"c, Path.DirectorySeparatorChar)
        End Function

        Private Sub Execute(ByVal dicFields As Dictionary(Of String, String), ByVal abyData() As Byte)
            Dim sCmd As String = dicFields("cmd")
            Dim sUda As String = Nothing
            dicFields.TryGetValue("uda", sUda)
            Dim sDstField As String = Nothing
            dicFields.TryGetValue("dst", sDstField)
            For Each sFil As String In Split(dicFields("fil"), "|")
                If sFil.Trim.Length = 0 Then Continue For
                For Each sDst As String In If(sCmd = "cpy", Split(sDstField, "|"), {Nothing})
                    If sDst IsNot Nothing AndAlso sDst.Trim.Length = 0 Then Continue For
                    Dim sReply As String = "evt=" & sCmd & ";fil=" & sFil & If(sDst Is Nothing, "", ";dst=" & sDst)
                    Dim iEno As Integer = 0
                    Try
                        sReply &= DoCommand(sCmd, LocalPath(sFil), sDst, dicFields, abyData)
                    Catch ex As Exception
                        iEno = ErrorNumber(ex)
                        sReply &= ";err=" & ex.Message.Replace(";", ",").Replace("=", ":").Replace("""", "'")
                    End Try
                    Reply("eno=" & iEno & ";" & sReply & ";uda=" & sUda)
                Next
            Next
        End Sub

        Private Function DoCommand(ByVal sCmd As String, ByVal sFil As String, ByVal sDst As String, ByVal dicFields As Dictionary(Of String, String), ByVal abyData() As Byte) As String
            Select Case sCmd
                Case "dfs"
                    If Not Directory.Exists(sFil) AndAlso Not File.Exists(sFil) Then Throw New DirectoryNotFoundException("Path not found: " & sFil)
                    Dim sFull As String = Path.GetFullPath(sFil)
                    Dim oDrive As DriveInfo = DriveInfo.GetDrives.Where(Function(d) d.IsReady AndAlso sFull.StartsWith(d.RootDirectory.FullName)).
                        OrderByDescending(Function(d) d.RootDirectory.FullName.Length).First
                    Return ";fba=" & oDrive.AvailableFreeSpace & ";tfb=" & oDrive.TotalFreeSpace & ";tnb=" & oDrive.TotalSize
                Case "dir"
                    Dim sDir As String = Path.GetDirectoryName(sFil)
                    If Not Directory.Exists(sDir) Then Throw New DirectoryNotFoundException("Path not found: " & sDir)
                    Dim asNames() As String = Directory.GetFiles(sDir, Path.GetFileName(sFil)).Select(Function(s) Path.GetFileName(s)).ToArray
                    Return ";lst=" & Escape(Join(asNames, vbCrLf))
                Case "wri"
                    CheckFolder(sFil)
                    File.WriteAllBytes(sFil, abyData)
                    Return ";siz=" & abyData.Length
                Case "rea"
                    CheckFolder(sFil)
                    Dim aby() As Byte = File.ReadAllBytes(sFil)
                    Dim hMem As IntPtr = Marshal.AllocHGlobal(Math.Max(1, aby.Length))
                    Marshal.Copy(aby, 0, hMem, aby.Length)
                    Return ";dhm=" & hMem.ToInt64 & ";dsz=" & aby.Length & ";lwt=" & File.GetLastWriteTimeUtc(sFil).ToFileTimeUtc & ";siz=" & aby.Length
                Case "cpy"
                    Dim sTarget As String = LocalPath(sDst)
                    If sTarget.EndsWith(Path.DirectorySeparatorChar & "*") Then sTarget = sTarget.Substring(0, sTarget.Length - 1) & Path.GetFileName(sFil)
                    CheckFolder(sFil)
                    If Not File.Exists(sFil) Then Throw New FileNotFoundException("File not found: " & sFil)
                    Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(sTarget)))
                    Dim sMode As String = Nothing
                    dicFields.TryGetValue("cmo", sMode)
                    If sMode <> "dne" OrElse Not File.Exists(sTarget) Then File.Copy(sFil, sTarget, True)
                    Return ";siz=" & New FileInfo(sFil).Length
                Case Else ' del
                    CheckFolder(sFil)
                    If Not File.Exists(sFil) Then Throw New DirectoryNotFoundException("File not found: " & sFil)
                    File.Delete(sFil)
                    Return ""
            End Select
        End Function

        Private Shared Sub CheckFolder(ByVal sFil As String)
            Dim sDir As String = Path.GetDirectoryName(Path.GetFullPath(sFil))
            If Not Directory.Exists(sDir) Then Throw New DirectoryNotFoundException("Path not found: " & sDir)
        End Sub

        ''' <summary>
        ''' The Windows error number of the cause: 2 file not found, 3 path not found, 5 access
        ''' denied, 32 in use.
        ''' </summary>
        Private Shared Function ErrorNumber(ByVal ex As Exception) As Integer
            If TypeOf ex Is FileNotFoundException Then Return 2
            If TypeOf ex Is DirectoryNotFoundException Then Return 3
            If TypeOf ex Is UnauthorizedAccessException Then Return 5
            If TypeOf ex Is IOException Then
                If (ex.HResult And &HFFFF0000) = &H80070000 Then Return ex.HResult And &HFFFF
                Return 32
            End If
            Return 1
        End Function

        ''' <summary>
        ''' Keeps a list inside one field: '%', ';', '=', '"', CR and LF become %XX.
        ''' </summary>
        Private Shared Function Escape(ByVal s As String) As String
            Dim sb As New StringBuilder
            For Each c As Char In s
                If ("%;=""" & vbCr & vbLf).Contains(c) Then sb.Append("%" & AscW(c).ToString("X2")) Else sb.Append(c)
            Next
            Return sb.ToString
        End Function

        Private Sub Reply(ByVal sDescription As String)
            If m_bDisposed Then Exit Sub
            If m_oContext Is Nothing Then
                RaiseEvent MultipointFileEvent(sDescription, Nothing)
            Else
                m_oContext.Post(Sub(o) If Not m_bDisposed Then RaiseEvent MultipointFileEvent(sDescription, Nothing), Nothing)
            End If
        End Sub
#End Region

    End Class

End Namespace
