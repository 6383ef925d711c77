''' <summary>
''' GaldeLia at work: the two or three folders on the command line are registered with DynDir, the
''' window carries the button that opens DirWatch, and below the first folder a text is kept in an
''' active file and the time of the last start in a shared parameter file.
''' </summary>
Public Module Example
    Public Sub Main(ByVal asFolders() As String)
        AccVbLib.AccVbLib.AccVb_Init("GaldeLia", "Example", "de-DE", False, ",", Nothing)
        AccVbLib.AccVbLib.AccVb_AppIsRunning()
        For i As Integer = 0 To asFolders.Length - 1
            DynDir.SetPath(i, "folder" & i, asFolders(i), asFolders(i), DIR_CHANGE_MODE.DCM_FREE)
        Next
        Application.Run(New frmExample)
    End Sub
End Module

Public Class frmExample
    Inherits Form

    Private WithEvents m_oText As New cActiveFileString(DynDir.GetDirPath(0) & "example.txt")
    Private WithEvents m_oParams As New cSharedParamFile(DynDir.GetDirPath(0) & "params.txt")
    Private WithEvents tbText As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True}
    Private labLastStart As New Label With {.Dock = DockStyle.Top}

    Public Sub New()
        Text = " GaldeLia example"
        Controls.Add(tbText)
        Controls.Add(labLastStart)
        DirWatchInfoButton.Dock = DockStyle.Bottom
        Controls.Add(DirWatchInfoButton)
    End Sub

    Private Sub tbText_TextChanged(sender As Object, e As EventArgs) Handles tbText.TextChanged
        m_oText.FileContent = tbText.Text
    End Sub

    Private Sub m_oText_evFileChanged(sender As cActiveFile) Handles m_oText.evContentValid, m_oText.evFileChanged
        If tbText.Text <> m_oText.FileContent Then tbText.Text = m_oText.FileContent
    End Sub

    Private Sub Me_Load(sender As Object, e As EventArgs) Handles Me.Load
        m_oParams.ChangeParam("laststart", DateAndTimeLib.DAT_GetCurrentTimeInDisplayFormat, True)
    End Sub

    Private Sub m_oParams_evParamChanged(sender As Object, sName As String, sValue As String) Handles m_oParams.evParamChanged
        labLastStart.Text = "Last start: " & m_oParams.GetValue("laststart")
    End Sub

    Private Sub Me_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        m_oParams.MarkForDispose()
        AccVb_Terminate("Example closed")
    End Sub
End Class
