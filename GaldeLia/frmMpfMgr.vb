' Shows a fixed notice in the form's text box when it loads, and exposes a queue info text that
' starts empty.
Imports AccVbLib.AccVbLib
Imports Timer = System.Timers.Timer

Partial Public Class frmMpfMgr

    Private m_sQueueInfo As String = ""

    Public Sub IndicateQueueInfo(ByRef sDescription As String, ByVal sInfo As String)
    End Sub

    Public ReadOnly Property QueueInfo As String
        Get
            ' Read-only: callers get the stored text and cannot set it through this property.
            Return m_sQueueInfo
        End Get
    End Property

    Private Sub Form_Load() Handles Me.Load
        With Me.rtb
            .Text = "MpfMgr is not activated"
        End With
    End Sub

End Class
