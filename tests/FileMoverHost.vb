''' <summary>
''' One FileMover main window for all FileMover tests, started as the program starts it: with a
''' source, two destination roots and a status folder on its command line. A file, an empty sub
''' folder of the source and a destination folder tree are already there at the start.
''' </summary>
Public Module FileMoverHost
    Public sSrc, sDst1, sDst2, sStatus As String
    Private m_frm As FileMover.frmMain

    Public Function Main() As FileMover.frmMain
        If m_frm IsNot Nothing Then Return m_frm
        Dim sRoot As String = NewDir("FileMover")
        sSrc = Path.Combine(sRoot, "src")
        sDst1 = Path.Combine(sRoot, "dst1")
        sDst2 = Path.Combine(sRoot, "dst2")
        sStatus = Path.Combine(sRoot, "status")
        Directory.CreateDirectory(Path.Combine(sSrc, "old"))
        Directory.CreateDirectory(Path.Combine(sSrc, "sub2"))
        File.WriteAllText(Path.Combine(sSrc, "old", "pre.txt"), "before start")
        Directory.CreateDirectory(Path.Combine(sDst1, "tree", "leaf"))
        Directory.CreateDirectory(sDst2)
        Directory.CreateDirectory(sStatus)
        AccVbLib.AccVbLib.AccVb_CmdLineArgs = New cCmdLineArgs({"FileMover.exe", sSrc, sDst1 & "|" & sDst2, sStatus})
        m_frm = New FileMover.frmMain
        m_frm.Show()
        Return m_frm
    End Function

    Public Function Ctl(Of T As Control)(ByVal sName As String) As T
        Return DirectCast(Main.Controls.Find(sName, True)(0), T)
    End Function

    Public Sub Click(ByVal sName As String)
        Raise(Ctl(Of Control)(sName), "OnClick", EventArgs.Empty)
    End Sub

    Public Function Led(ByVal i As Integer) As ctlLed.LEDSTATUS
        Return Ctl(Of ctlLedArray)("LedArray").Led(i).LedStat(False)
    End Function
End Module
