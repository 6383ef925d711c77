' Makes writing, reading and deleting a file through a MultipointFile object behave as blocking
' calls. Each public method checks that the application is running and that no other call on this
' instance is in progress, then sends a semicolon-separated key=value command tagged with a fresh
' command id. It pumps messages until the event handler says every expected reply for that id has
' arrived. The handler and the methods share the kept reply text, the ready flag, the command id
' and the reply counter, so only one command can be outstanding per instance. The kept reply's eno
' field is then mapped to an SMA_RETURNCODE, and Load also copies data out of the global memory
' block the reply names.
Option Strict Off
Option Explicit On
Imports AccVbLib
Imports Melnorel

<Obsolete("use cMultipointFileX or cActiveFile instead")>
Public Class cMultipointFileSync
    Inherits cAccVbClass
    ''' <summary>
    ''' Created with the instance; its MultipointFileEvent replies are handled by m_oMpfo_MpfEvent,
    ''' and it is disposed in Me_evDispose.
    ''' </summary>
    Private WithEvents m_oMpfo As New MultipointFile

    ''' <summary>
    ''' Reply text the methods parse after waiting: the first error reply of the current command,
    ''' else its last reply. It is not cleared between commands, so the handler tells old from new
    ''' by the uda tag.
    ''' </summary>
    Private m_sEventDescription As String = ""
    ''' <summary>
    ''' Set for the whole send-and-wait sequence. The wait loop calls DoEvents, so a nested call
    ''' arriving meanwhile sees this flag and returns SMA_BUSY rather than overwriting the shared
    ''' state.
    ''' </summary>
    Private m_bBusy As Boolean = False
    ''' <summary>
    ''' Cleared before each send and set only by the event handler; the wait loops spin on it.
    ''' </summary>
    Private m_bReady As Boolean = False
    ''' <summary>
    ''' Incremented before each command so replies can be matched to the command that is waiting.
    ''' </summary>
    Private m_i64CmdId As Long = 0
    ''' <summary>
    ''' Replies still expected for the current command, seeded from the number of separated names in
    ''' the file name.
    ''' </summary>
    Private m_i32TaskCtr As Integer = 0

    ''' <summary>
    ''' Values run from 0 for SMA_OK through 8 for SMA_APPNOTRUNNING, in declaration order.
    ''' </summary>
    Public Enum SMA_RETURNCODE
        SMA_OK = 0
        SMA_BUSY
        SMA_CMDERR
        SMA_NOACCESS
        SMA_FAILED
        SMA_WRITEPROTECT
        SMA_NOVALIDHANDLE
        SMA_NOVALIDPOINTER
        SMA_APPNOTRUNNING
    End Enum

    Private Sub Me_evDispose() Handles Me.evDispose
        cObjectMgr.DisposeObj(m_oMpfo)
    End Sub

    ''' <summary>
    ''' Writes abyData to every location named in sFileName and returns once all replies are in.
    ''' With bErrMsg set, each failure is also reported through AccVb_Msg.
    ''' </summary>
    Public Function Store(ByVal abyData() As Byte, ByVal sFileName As String, Optional ByVal bErrMsg As Boolean = False) As SMA_RETURNCODE
        Dim sCmd As String = ""
        Dim sError As String = ""

        ' When the application is not running, no command is sent and the shared state is left
        ' untouched.
        If AccVb_AppStatus = APPSTATUS.RUNNING Then
            If m_bBusy Then
                Store = SMA_RETURNCODE.SMA_BUSY
                If bErrMsg Then
                    AccVb_Msg(Me, MSGLEVEL.DEBUG_MSG, f_oMultiLang.GetText(36, "Multipler Dateizugriff: Speichern"), f_oMultiLang.GetText(37, "MPFO wird bereits benutzt"), , , sFileName)
                End If
            Else
                m_bBusy = True
                m_i64CmdId += 1
                ' For example, id 4 and file x.dat give "cmd=wri;fil=x.dat;uda=4*".
                sCmd = "cmd=wri;fil=" & sFileName & ";uda=" & CStr(m_i64CmdId) & "*"
                ' Must be set before sending, because the handler counts replies down from this
                ' value.
                m_i32TaskCtr = AccVb_SeparatedStringsCnt(sFileName)
                ' Reset before SendCommand, so a reply raised during the send can still set it.
                m_bReady = False
                ' A result other than MPFS_Ok means the command was refused. No reply is awaited
                ' and SMA_CMDERR is returned.
                If m_oMpfo.SendCommand(sCmd, abyData) = MultipointFile.MPF_STATUS.MPFS_Ok Then
                    ' Sleep(0) yields the time slice and DoEvents lets the reply event run on this
                    ' thread. The loop ends only when the handler sets m_bReady.
                    Do
                        Win32.Sleep(0)
                        System.Windows.Forms.Application.DoEvents()
                    Loop Until m_bReady
                    ' The reply read here is the one the handler kept, so it belongs to this
                    ' command's id.
                    sError = AccVb_GetParam(m_sEventDescription, "eno", ";", "=")
                    If AccVb_String2Int32(sError) Then
                        ' eno 3 maps to SMA_NOACCESS, 5 to SMA_WRITEPROTECT, and any other value
                        ' to SMA_FAILED with the err text. An absent or zero eno means success.
                        Select Case AccVb_String2Int32(sError)
                            Case 3
                                Store = SMA_RETURNCODE.SMA_NOACCESS
                                If bErrMsg Then
                                    AccVb_Msg(Me, MSGLEVEL.DEBUG_MSG, f_oMultiLang.GetText(36, "Multipler Dateizugriff: Speichern"), f_oMultiLang.GetText(38, "Auf den Pfad") & " " & AccVb_GetParam(m_sEventDescription, "fil", ";", "=") & " " & f_oMultiLang.GetText(39, "kann nicht zugegriffen werden"), f_oMultiLang.GetText(40, "Bitte prüfen Sie diesen Pfad und wiederholen Sie dann die Aktion"))
                                End If
                            Case 5
                                Store = SMA_RETURNCODE.SMA_WRITEPROTECT
                                If bErrMsg Then
                                    AccVb_Msg(Me, MSGLEVEL.DEBUG_MSG, f_oMultiLang.GetText(36, "Multipler Dateizugriff: Speichern"), f_oMultiLang.GetText(41, "Die Datei") & " " & AccVb_GetParam(m_sEventDescription, "fil", ";", "=") & " " & f_oMultiLang.GetText(42, "ist schreibgeschützt"), f_oMultiLang.GetText(43, "Bitte entfernen Sie den Schreibschutz und wiederholen Sie dann die Aktion"))
                                End If
                            Case Else
                                Store = SMA_RETURNCODE.SMA_FAILED
                                If bErrMsg Then
                                    AccVb_Msg(Me, MSGLEVEL.DEBUG_MSG, f_oMultiLang.GetText(36, "Multipler Dateizugriff: Speichern"), f_oMultiLang.GetText(44, "Fehler Nr.") & " " & sError & ": " & AccVb_GetParam(m_sEventDescription, "err", ";", "="), , , AccVb_GetParam(m_sEventDescription, "fil", ";", "="))
                                End If
                        End Select
                    Else
                        Store = SMA_RETURNCODE.SMA_OK
                    End If
                Else
                    ' The command was refused, so there is no reply to wait for and m_bReady stays
                    ' False.
                    Store = SMA_RETURNCODE.SMA_CMDERR
                    If bErrMsg Then
                        AccVb_Msg(Me, MSGLEVEL.DEBUG_MSG, f_oMultiLang.GetText(36, "Multipler Dateizugriff: Speichern"), f_oMultiLang.GetText(45, "Kommando wurde von MPFO nicht akzeptiert"), , , sCmd)
                    End If
                End If
                ' Reached on every path after a send attempt, so the next call is not reported as
                ' busy.
                m_bBusy = False
            End If
        Else
            Store = SMA_RETURNCODE.SMA_APPNOTRUNNING
            If bErrMsg Then
                AccVb_Msg(Me, MSGLEVEL.DEBUG_MSG, f_oMultiLang.GetText(36, "Multipler Dateizugriff: Speichern"), f_oMultiLang.GetText(46, "Anwendung wird gerade gestartet oder beendet," & vbCr & "Multiple Dateizugriffe sind daher zur Zeit nicht möglich."), , , sCmd)
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads a file through the MultipointFile object and returns its content in sData. The error
    ''' mapping matches Store, except that eno 5 falls under SMA_FAILED here.
    ''' </summary>
    <Obsolete("Load mit String, aber Store mit ByteArray??? --> auf cMultipointFileX umstellen!")> _
    Public Function Load(ByRef sData As String, ByVal sFileName As String, Optional ByVal bErrMsg As Boolean = False) As SMA_RETURNCODE
        ' Cleared first, so every path that is not SMA_OK returns an empty string.
        sData = ""
        Dim sCmd As String = ""
        Dim sError As String = ""
        Dim sHmem As String = ""
        If AccVb_AppStatus = APPSTATUS.RUNNING Then
            If m_bBusy Then
                Load = SMA_RETURNCODE.SMA_BUSY
                If bErrMsg Then
                    AccVb_Msg(Me, MSGLEVEL.DEBUG_MSG, f_oMultiLang.GetText(47, "Multipler Dateizugriff: Laden"), f_oMultiLang.GetText(37, "MPFO wird bereits benutzt"), , , sFileName)
                End If
            Else
                m_bBusy = True
                m_i64CmdId += 1
                Dim dHmem As IntPtr
                Dim i64DataSize As Long
                Dim dPtr As IntPtr
                sCmd = "cmd=rea;fil=" & sFileName & ";uda=" & CStr(m_i64CmdId) & "*"
                m_i32TaskCtr = AccVb_SeparatedStringsCnt(sFileName)
                m_bReady = False
                If m_oMpfo.SendCommand(sCmd, Nothing) = MultipointFile.MPF_STATUS.MPFS_Ok Then
                    Do
                        Win32.Sleep(0)
                        System.Windows.Forms.Application.DoEvents()
                    Loop Until m_bReady
                    sError = AccVb_GetParam(m_sEventDescription, "eno", ";", "=")
                    If AccVb_String2Int32(sError) Then
                        Select Case AccVb_String2Int32(sError)
                            Case 3
                                Load = SMA_RETURNCODE.SMA_NOACCESS
                                If bErrMsg Then
                                    AccVb_Msg(Me, MSGLEVEL.DEBUG_MSG, f_oMultiLang.GetText(47, "Multipler Dateizugriff: Laden"), f_oMultiLang.GetText(38, "Auf den Pfad") & " " & AccVb_GetParam(m_sEventDescription, "fil", ";", "=") & " " & f_oMultiLang.GetText(39, "kann nicht zugegriffen werden"), f_oMultiLang.GetText(40, "Bitte prüfen Sie diesen Pfad und wiederholen Sie dann die Aktion"))
                                End If
                            Case Else
                                Load = SMA_RETURNCODE.SMA_FAILED
                                If bErrMsg Then
                                    AccVb_Msg(Me, MSGLEVEL.DEBUG_MSG, f_oMultiLang.GetText(47, "Multipler Dateizugriff: Laden"), f_oMultiLang.GetText(44, "Fehler Nr.") & " " & sError & ": " & AccVb_GetParam(m_sEventDescription, "err", ";", "="), , , AccVb_GetParam(m_sEventDescription, "fil", ";", "="))
                                End If
                        End Select
                    Else
                        ' On success the reply carries a global memory handle in dhm and the data
                        ' size in dsz. An empty dhm gives SMA_NOVALIDHANDLE.
                        sHmem = AccVb_GetParam(m_sEventDescription, "dhm", ";", "=")
                        If Len(sHmem) Then
                            ' The handle travels as decimal text in the reply and is converted
                            ' back to a pointer-sized value.
                            dHmem = AccVb_String2Int64(sHmem)
                            i64DataSize = AccVb_String2Int32(AccVb_GetParam(m_sEventDescription, "dsz", ";", "="))
                            ' GlobalLock turns the handle into an address; IntPtr.Zero means it
                            ' failed and gives SMA_NOVALIDPOINTER.
                            dPtr = Win32.GlobalLock(dHmem)
                            If dPtr <> IntPtr.Zero Then
                                ' Preallocates a string of i64DataSize NUL characters as the copy
                                ' target.
                                sData = New String(ChrW(0), CInt(i64DataSize))
                                ' Fills the preallocated string from the locked block, so the
                                ' result's length is set by dsz rather than by any terminator in
                                ' the data.
                                Win32.CopyMemoryIntoString(sData, dPtr, i64DataSize)
                                Load = SMA_RETURNCODE.SMA_OK
                            Else
                                Load = SMA_RETURNCODE.SMA_NOVALIDPOINTER
                                If bErrMsg Then
                                    AccVb_Msg(Me, MSGLEVEL.DEBUG_MSG, f_oMultiLang.GetText(47, "Multipler Dateizugriff: Laden"), f_oMultiLang.GetText(48, "Zum Speicher-Handle konnte kein Zeiger ermittelt werden"), , , sCmd)
                                End If
                            End If
                            ' Unlock and free run whether or not the lock succeeded, so this
                            ' method releases the block the reply handed over and the handle must
                            ' not be used afterwards.
                            Win32.GlobalUnlock(dHmem)
                            Win32.GlobalFree(dHmem)
                        Else
                            Load = SMA_RETURNCODE.SMA_NOVALIDHANDLE
                            If bErrMsg Then
                                AccVb_Msg(Me, MSGLEVEL.DEBUG_MSG, f_oMultiLang.GetText(47, "Multipler Dateizugriff: Laden"), f_oMultiLang.GetText(49, "MPF lieferte kein gültiges Speicher-Handle"), , , sCmd)
                            End If
                        End If
                    End If
                Else
                    Load = SMA_RETURNCODE.SMA_CMDERR
                    If bErrMsg Then
                        AccVb_Msg(Me, MSGLEVEL.DEBUG_MSG, f_oMultiLang.GetText(47, "Multipler Dateizugriff: Laden"), f_oMultiLang.GetText(45, "Kommando wurde von MPFO nicht akzeptiert"), , , sCmd)
                    End If
                End If
                m_bBusy = False
            End If
        Else
            Load = SMA_RETURNCODE.SMA_APPNOTRUNNING
            If bErrMsg Then
                AccVb_Msg(Me, MSGLEVEL.DEBUG_MSG, f_oMultiLang.GetText(47, "Multipler Dateizugriff: Laden"), f_oMultiLang.GetText(46, "Anwendung wird gerade gestartet oder beendet," & vbCr & "Multiple Dateizugriffe sind daher zur Zeit nicht möglich.)"), , , sCmd)
            End If
        End If
    End Function

    ''' <summary>
    ''' Deletes the file at every named location, with the same busy check, waiting and eno mapping
    ''' as Store.
    ''' </summary>
    <Obsolete("auf cMultipointFileX umstellen!")> _
    Public Function Delete(ByVal sFileName As String, Optional ByVal bErrMsg As Boolean = False) As SMA_RETURNCODE
        Dim sCmd As String = ""
        Dim sError As String = ""
        If AccVb_AppStatus = APPSTATUS.RUNNING Then
            If m_bBusy Then
                Delete = SMA_RETURNCODE.SMA_BUSY
                If bErrMsg Then
                    AccVb_Msg(Me, MSGLEVEL.DEBUG_MSG, f_oMultiLang.GetText(50, "Multipler Dateizugriff: Löschen"), f_oMultiLang.GetText(37, "MPFO wird bereits benutzt"), , , sFileName)
                End If
            Else
                m_bBusy = True
                m_i64CmdId += 1
                sCmd = "cmd=del;fil=" & sFileName & ";uda=" & CStr(m_i64CmdId) & "*"
                m_i32TaskCtr = AccVb_SeparatedStringsCnt(sFileName)
                m_bReady = False
                ' Delete sends no data, so a zero pointer and a zero length are passed.
                If m_oMpfo.SendCommand(sCmd, IntPtr.Zero, 0) = MultipointFile.MPF_STATUS.MPFS_Ok Then
                    Do
                        Win32.Sleep(0)
                        System.Windows.Forms.Application.DoEvents()
                    Loop Until m_bReady
                    sError = AccVb_GetParam(m_sEventDescription, "eno", ";", "=")
                    If AccVb_String2Int32(sError) Then
                        Select Case AccVb_String2Int32(sError)
                            Case 3
                                Delete = SMA_RETURNCODE.SMA_NOACCESS
                                If bErrMsg Then
                                    AccVb_Msg(Me, MSGLEVEL.DEBUG_MSG, f_oMultiLang.GetText(50, "Multipler Dateizugriff: Löschen"), f_oMultiLang.GetText(38, "Auf den Pfad") & " " & AccVb_GetParam(m_sEventDescription, "fil", ";", "=") & " " & f_oMultiLang.GetText(39, "kann nicht zugegriffen werden"), f_oMultiLang.GetText(40, "Bitte prüfen Sie diesen Pfad und wiederholen Sie dann die Aktion"))
                                End If
                            Case 5
                                Delete = SMA_RETURNCODE.SMA_WRITEPROTECT
                                If bErrMsg Then
                                    AccVb_Msg(Me, MSGLEVEL.DEBUG_MSG, f_oMultiLang.GetText(50, "Multipler Dateizugriff: Löschen"), f_oMultiLang.GetText(41, "Die Datei") & " " & AccVb_GetParam(m_sEventDescription, "fil", ";", "=") & " " & f_oMultiLang.GetText(42, "ist schreibgeschützt"), f_oMultiLang.GetText(43, "Bitte entfernen Sie den Schreibschutz und wiederholen Sie dann die Aktion"))
                                End If
                            Case Else
                                Delete = SMA_RETURNCODE.SMA_FAILED
                                If bErrMsg Then
                                    AccVb_Msg(Me, MSGLEVEL.DEBUG_MSG, f_oMultiLang.GetText(50, "Multipler Dateizugriff: Löschen"), f_oMultiLang.GetText(44, "Fehler Nr.") & " " & sError & ": " & AccVb_GetParam(m_sEventDescription, "err", ";", "="), , , AccVb_GetParam(m_sEventDescription, "fil", ";", "="))
                                End If
                        End Select
                    Else
                        Delete = SMA_RETURNCODE.SMA_OK
                    End If
                Else
                    Delete = SMA_RETURNCODE.SMA_CMDERR
                    If bErrMsg Then
                        AccVb_Msg(Me, MSGLEVEL.DEBUG_MSG, f_oMultiLang.GetText(50, "Multipler Dateizugriff: Löschen"), f_oMultiLang.GetText(45, "Kommando wurde von MPFO nicht akzeptiert"), , , sCmd)
                    End If
                End If
                m_bBusy = False
            End If
        Else
            Delete = SMA_RETURNCODE.SMA_APPNOTRUNNING
            If bErrMsg Then
                AccVb_Msg(Me, MSGLEVEL.DEBUG_MSG, f_oMultiLang.GetText(50, "Multipler Dateizugriff: Speichern"), f_oMultiLang.GetText(46, "Anwendung wird gerade gestartet oder beendet," & vbCr & "Multiple Dateizugriffe sind daher zur Zeit nicht möglich."), , , sCmd)
            End If
        End If
    End Function

    ''' <summary>
    ''' Runs on each reply. It decides whether the reply belongs to the waiting command, counts it,
    ''' keeps the one the caller should see, and releases the wait loop.
    ''' </summary>
    Private Sub m_oMpfo_MpfEvent(ByVal sDescription As String, ByVal data As Object) Handles m_oMpfo.MultipointFileEvent
        Dim nPos As Integer
        ' Only replies tagged with the current command id count. The trailing "*" keeps id 1 from
        ' matching a reply for id 11, so late replies to earlier commands are dropped. The reply
        ' may start with its eno field, as in "eno=0;evt=wri;...".
        If InStr(1, sDescription, ";uda=" & CStr(m_i64CmdId) & "*") Then
            ' The search runs on the reply with ";" prepended, so an eno at the very start is also
            ' found. Position nPos there is where "eno=" starts in the original, so the value
            ' starts at nPos + 4.
            nPos = InStr(1, ";" & sDescription, ";eno=")
            If nPos > 0 Then
                ' For "evt=wri;eno=3;fil=x", nPos is 9 and Mid$ from 13 yields "3;fil=x".
                Dim sEvent As String = Mid$(sDescription, nPos + 4)
                ' Cuts the value at the next ";", giving "3" in that example. A value at the end
                ' of the reply is kept whole.
                nPos = InStr(1, sEvent, ";")
                If nPos > 0 Then
                    sEvent = Left$(sEvent, nPos - 1)
                End If
                ' A reply whose eno is 997 neither changes the counter nor ends the wait; the
                ' command keeps waiting for its other replies.
                If sEvent <> "997" Then
                    ' One reply is expected per location in the file name. With three locations
                    ' the counter goes 3 to 2 to 1. The first error reply of the command is kept
                    ' for the caller to read, else the last reply.
                    Dim bErrKept As Boolean = InStr(1, m_sEventDescription, ";uda=" & CStr(m_i64CmdId) & "*") > 0
                    ' Above one, this is not the last expected reply, so only the counter moves
                    ' and the wait goes on.
                    If m_i32TaskCtr > 1 Then
                        m_i32TaskCtr -= 1
                        ' A non-zero eno converts to True under Option Strict Off, so only an
                        ' error reply is kept early.
                        If Not bErrKept AndAlso AccVb_String2Int32(sEvent) Then m_sEventDescription = sDescription
                    Else
                        If Not bErrKept Then m_sEventDescription = sDescription
                        ' The last expected reply ends the wait, whether or not an earlier error
                        ' was kept.
                        m_bReady = True
                    End If
                End If
            Else
                ' A tagged reply without an eno field is kept and ends the wait at once, whatever
                ' the counter says.
                m_sEventDescription = sDescription
                m_bReady = True
            End If
        End If
    End Sub

End Class
