Imports System.IO
Imports AccVbLib

''' <summary>
''' Disk-space watch: one ctlDirWatch row for each DynDir path with an id, made when the window
''' first loads. The thresholds in GB are kept as id=GB lines through a cSharedParamFile beside
''' DynDir's path configuration file. cbInfo, placed by the program on its own window, shows this
''' window.
''' </summary>
Public Class frmDirWatch
    Inherits AccVbForm

    Private Const cnstThresholdFileName As String = "DirWatch.txt"

    Public WithEvents cbInfo As New Button With {.Text = "DirWatch", .AutoSize = True}
    Private WithEvents m_oThresholds As cSharedParamFile

    Public Sub New()
        Text = " DirWatch"
        AutoScroll = True
        Width = 770 : Height = 200
    End Sub

    Private Sub cbInfo_Click(sender As Object, e As EventArgs) Handles cbInfo.Click
        AccVbLib.AccVbLib.AccVb_ShowAtMousePos(Me, -20, 20)
    End Sub

    ''' <summary>
    ''' Subscribed here, once module GaldeLia is made, the rows are relabelled after its own
    ''' evLanguage handler has loaded the new language's texts.
    ''' </summary>
    Private Sub Me_Load(sender As Object, e As EventArgs) Handles Me.Load
        AddHandler AccVbLib.AccVbLib.evLanguage, AddressOf LanguageHandler
        m_oThresholds = New cSharedParamFile(Path.Combine(Path.GetDirectoryName(DynDir.PathCfgFilePath), cnstThresholdFileName))
    End Sub

    Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then e.Cancel = True : Hide()
    End Sub

    ''' <summary>
    ''' The rows are made once the thresholds file has been read, so each starts with its value.
    ''' </summary>
    Private Sub m_oThresholds_evParamsLoaded(ByVal sender As Object) Handles m_oThresholds.evParamsLoaded
        For i As Integer = DynDir.PathData.Count - 1 To 0 Step -1
            Dim oPathData = DynDir.PathData(i)
            If Len(oPathData.PathId) = 0 Then Continue For
            Dim oRow As New ctlDirWatch With {.Dock = DockStyle.Top}
            Controls.Add(oRow)
            AddHandler oRow.evValueChanged, AddressOf Row_evValueChanged
            oRow.Tag = i
            oRow.Init(i, RowLabel(i), DynDir.GetDirPath(i), oPathData.DirChangeMode, m_oThresholds.GetValue(oPathData.PathId, "0"), oPathData.PathId)
            oRow.LanguageHandler(RowLabel(i))
        Next
    End Sub

    Private Sub Row_evValueChanged(ByVal lIdx As Integer, ByVal sValue As String)
        m_oThresholds.ChangeParam(DynDir.PathData(lIdx).PathId, sValue)
    End Sub

    Private Sub LanguageHandler()
        For Each oRow As ctlDirWatch In Controls.OfType(Of ctlDirWatch)()
            oRow.LanguageHandler(RowLabel(CInt(oRow.Tag)))
        Next
    End Sub

    ''' <summary>
    ''' The path's description, or else its id.
    ''' </summary>
    Private Function RowLabel(ByVal i As Integer) As String
        Return If(Len(DynDir.PathData(i).Description), DynDir.PathData(i).Description, DynDir.PathData(i).PathId)
    End Function

End Class
