Imports AccVbLib

Public Class frmSystemMonitor
    Inherits AccVbLib.AccVbForm

    ''' <summary>
    ''' The totals only grow. Nothing here resets them.
    ''' </summary>
    Private m_i64DirectoriesCreated As Int64 = 0
    Private m_i64FilesCopied As Int64 = 0
    Private m_i64FilesDeleted As Int64 = 0

    ''' <summary>
    ''' Increase the count of directories created.
    ''' </summary>
    ''' <param name="sender">Calling sender</param>
    ''' <param name="i64Directories">Usually 1 for each directory created</param>
    ''' <remarks></remarks>
    Public Sub DirectoriesCreated(sender As Object, i64Directories As Int64)
        Me.m_i64DirectoriesCreated += i64Directories
    End Sub

    ''' <summary>
    ''' Increase the count of files copied.
    ''' </summary>
    ''' <param name="sender">Calling sender</param>
    ''' <param name="i64Files">Usually 1 for each file copied</param>
    ''' <remarks></remarks>
    Public Sub FilesCopied(sender As Object, i64Files As Int64)
        Me.m_i64FilesCopied += i64Files
    End Sub

    ''' <summary>
    ''' Increase the count of files deleted.
    ''' </summary>
    ''' <param name="sender">Calling sender</param>
    ''' <param name="i64Files">Usually 1 for each file deleted</param>
    ''' <remarks></remarks>
    Public Sub FilesDeleted(sender As Object, i64Files As Int64)
        Me.m_i64FilesDeleted += i64Files
    End Sub

    Private Sub frmSystemMonitor_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' Refreshes the display once per second.
        TimerMgr.Subscribe(Me, frmTimerMgr.TIMER_TYPE.TT_EVERY_SECOND)
    End Sub

    ''' <summary>
    ''' Int truncates the percentage, and nothing caps it: 48 triggers per second show 75%, 70 show
    ''' 109%. Memory is shown in whole megabytes by integer division, e.g. 5,000,000 bytes show 4
    ''' MB. False means no collection is forced before measuring.
    ''' </summary>
    Private Sub frmSystemMonitor_evTimer(eTimerType As AccVbLib.frmTimerMgr.TIMER_TYPE, dblTimerValue As Double) Handles MyBase.evTimer
        'Show the Reactivity level of the system
        Me.rtb.Text = "Elapsed operating time: " & DAT_GetElapsedOperatingTime() & " hh:mm" & vbNewLine &
                      "Reactivity level: " & Int(TimerMgr.TriggerPerSecond * 100 / 64) & "%" & vbNewLine &
                      "GC.TotalMemory: " & GC.GetTotalMemory(False) \ 1048576 & " MB" & vbNewLine &
                      "Directories created: " & Me.m_i64DirectoriesCreated & vbNewLine &
                      "Files copied: " & Me.m_i64FilesCopied & vbNewLine &
                      "Files deleted: " & Me.m_i64FilesDeleted
    End Sub

End Class
