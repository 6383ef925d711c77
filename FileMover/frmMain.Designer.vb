<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.tbSrcPath = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.cbShowLog = New AccVbLib.ctlUnselectableButton
        Me.Label2 = New System.Windows.Forms.Label
        Me.tbDstPath = New System.Windows.Forms.TextBox
        Me.cbObjMgr = New AccVbLib.ctlUnselectableButton
        Me.chbMoveFiles = New System.Windows.Forms.CheckBox
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.labSrc = New System.Windows.Forms.Label
        Me.labDst = New System.Windows.Forms.Label
        Me.cbShowHelp = New AccVbLib.ctlUnselectableButton
        Me.chbSyncDirs = New System.Windows.Forms.CheckBox
        Me.cbShowPendingObjects = New AccVbLib.ctlUnselectableButton
        Me.labLastFileSync = New System.Windows.Forms.Label
        Me.labLastDirSync = New System.Windows.Forms.Label
        Me.LedArray = New AccVbLib.ctlLedArray(-1, -1)
        Me.labClock = New System.Windows.Forms.Label
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.tbMsg = New System.Windows.Forms.TextBox
        Me.lbFilesToMove = New System.Windows.Forms.ListBox
        Me.chbAutoReconnect = New System.Windows.Forms.CheckBox
        Me.cbReconnect = New AccVbLib.ctlUnselectableButton
        Me.cbShowSystemMonitor = New System.Windows.Forms.Button
        Me.pbOemLogo = New System.Windows.Forms.PictureBox
        Me.tbRoutineCallIntervalMin = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.tbTargetDirForStatusMsgFiles = New System.Windows.Forms.TextBox
        Me.Label6 = New System.Windows.Forms.Label
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.pbOemLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tbSrcPath
        '
        Me.tbSrcPath.AllowDrop = True
        Me.tbSrcPath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbSrcPath.Location = New System.Drawing.Point(81, 0)
        Me.tbSrcPath.Name = "tbSrcPath"
        Me.tbSrcPath.Size = New System.Drawing.Size(387, 20)
        Me.tbSrcPath.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(-20, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(101, 18)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Source:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'cbShowLog
        '
        Me.cbShowLog.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbShowLog.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cbShowLog.Image = CType(resources.GetObject("cbShowLog.Image"), System.Drawing.Image)
        Me.cbShowLog.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cbShowLog.Location = New System.Drawing.Point(468, 0)
        Me.cbShowLog.Name = "cbShowLog"
        Me.cbShowLog.Padding = New System.Windows.Forms.Padding(0, 0, 0, 1)
        Me.cbShowLog.Size = New System.Drawing.Size(57, 24)
        Me.cbShowLog.TabIndex = 4
        Me.cbShowLog.TabStop = False
        Me.cbShowLog.Text = "Log"
        Me.cbShowLog.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cbShowLog.UseVisualStyleBackColor = False
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(-20, 19)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(101, 18)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Destination:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'tbDstPath
        '
        Me.tbDstPath.AllowDrop = True
        Me.tbDstPath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbDstPath.Location = New System.Drawing.Point(81, 19)
        Me.tbDstPath.Name = "tbDstPath"
        Me.tbDstPath.Size = New System.Drawing.Size(387, 20)
        Me.tbDstPath.TabIndex = 5
        '
        'cbObjMgr
        '
        Me.cbObjMgr.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbObjMgr.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cbObjMgr.Image = CType(resources.GetObject("cbObjMgr.Image"), System.Drawing.Image)
        Me.cbObjMgr.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cbObjMgr.Location = New System.Drawing.Point(468, 46)
        Me.cbObjMgr.Name = "cbObjMgr"
        Me.cbObjMgr.Size = New System.Drawing.Size(119, 24)
        Me.cbObjMgr.TabIndex = 7
        Me.cbObjMgr.TabStop = False
        Me.cbObjMgr.Text = "Objects"
        Me.cbObjMgr.UseVisualStyleBackColor = False
        '
        'chbMoveFiles
        '
        Me.chbMoveFiles.AutoSize = True
        Me.chbMoveFiles.Location = New System.Drawing.Point(83, 40)
        Me.chbMoveFiles.Name = "chbMoveFiles"
        Me.chbMoveFiles.Size = New System.Drawing.Size(89, 17)
        Me.chbMoveFiles.TabIndex = 8
        Me.chbMoveFiles.Text = "Move files -->"
        Me.chbMoveFiles.UseVisualStyleBackColor = True
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        '
        'labSrc
        '
        Me.labSrc.AutoSize = True
        Me.labSrc.Location = New System.Drawing.Point(18, 58)
        Me.labSrc.Name = "labSrc"
        Me.labSrc.Size = New System.Drawing.Size(66, 13)
        Me.labSrc.TabIndex = 10
        Me.labSrc.Text = "Source-Path"
        '
        'labDst
        '
        Me.labDst.AutoSize = True
        Me.labDst.Location = New System.Drawing.Point(18, 74)
        Me.labDst.Name = "labDst"
        Me.labDst.Size = New System.Drawing.Size(85, 13)
        Me.labDst.TabIndex = 11
        Me.labDst.Text = "Destination-Path"
        '
        'cbShowHelp
        '
        Me.cbShowHelp.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbShowHelp.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cbShowHelp.Image = CType(resources.GetObject("cbShowHelp.Image"), System.Drawing.Image)
        Me.cbShowHelp.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cbShowHelp.Location = New System.Drawing.Point(524, 0)
        Me.cbShowHelp.Name = "cbShowHelp"
        Me.cbShowHelp.Padding = New System.Windows.Forms.Padding(0, 0, 0, 1)
        Me.cbShowHelp.Size = New System.Drawing.Size(63, 24)
        Me.cbShowHelp.TabIndex = 12
        Me.cbShowHelp.TabStop = False
        Me.cbShowHelp.Text = "Help"
        Me.cbShowHelp.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cbShowHelp.UseVisualStyleBackColor = False
        '
        'chbSyncDirs
        '
        Me.chbSyncDirs.AutoSize = True
        Me.chbSyncDirs.Location = New System.Drawing.Point(186, 40)
        Me.chbSyncDirs.Name = "chbSyncDirs"
        Me.chbSyncDirs.Size = New System.Drawing.Size(152, 17)
        Me.chbSyncDirs.TabIndex = 13
        Me.chbSyncDirs.Text = "Synchronise Directories <--"
        Me.chbSyncDirs.UseVisualStyleBackColor = True
        '
        'cbShowPendingObjects
        '
        Me.cbShowPendingObjects.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbShowPendingObjects.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cbShowPendingObjects.Location = New System.Drawing.Point(468, 69)
        Me.cbShowPendingObjects.Name = "cbShowPendingObjects"
        Me.cbShowPendingObjects.Size = New System.Drawing.Size(119, 24)
        Me.cbShowPendingObjects.TabIndex = 14
        Me.cbShowPendingObjects.TabStop = False
        Me.cbShowPendingObjects.Text = "Pending"
        Me.cbShowPendingObjects.UseVisualStyleBackColor = False
        '
        'labLastFileSync
        '
        Me.labLastFileSync.AutoSize = True
        Me.labLastFileSync.Location = New System.Drawing.Point(18, 90)
        Me.labLastFileSync.Name = "labLastFileSync"
        Me.labLastFileSync.Size = New System.Drawing.Size(82, 13)
        Me.labLastFileSync.TabIndex = 15
        Me.labLastFileSync.Text = "Last File Sync: -"
        '
        'labLastDirSync
        '
        Me.labLastDirSync.AutoSize = True
        Me.labLastDirSync.Location = New System.Drawing.Point(18, 106)
        Me.labLastDirSync.Name = "labLastDirSync"
        Me.labLastDirSync.Size = New System.Drawing.Size(79, 13)
        Me.labLastDirSync.TabIndex = 15
        Me.labLastDirSync.Text = "Last Dir Sync: -"
        '
        'LedArray
        '
        Me.LedArray.Columns = 1
        Me.LedArray.Location = New System.Drawing.Point(1, 56)
        Me.LedArray.Name = "LedArray"
        Me.LedArray.Rows = 4
        Me.LedArray.Size = New System.Drawing.Size(16, 65)
        Me.LedArray.TabIndex = 16
        '
        'labClock
        '
        Me.labClock.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.labClock.BackColor = System.Drawing.Color.DarkGray
        Me.labClock.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.labClock.ForeColor = System.Drawing.Color.White
        Me.labClock.Location = New System.Drawing.Point(351, 56)
        Me.labClock.Name = "labClock"
        Me.labClock.Size = New System.Drawing.Size(117, 24)
        Me.labClock.TabIndex = 17
        Me.labClock.Text = "00:00:00"
        Me.labClock.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 157)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.tbMsg)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.lbFilesToMove)
        Me.SplitContainer1.Size = New System.Drawing.Size(587, 131)
        Me.SplitContainer1.SplitterDistance = 57
        Me.SplitContainer1.TabIndex = 19
        '
        'tbMsg
        '
        Me.tbMsg.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tbMsg.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbMsg.Location = New System.Drawing.Point(0, 0)
        Me.tbMsg.Multiline = True
        Me.tbMsg.Name = "tbMsg"
        Me.tbMsg.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.tbMsg.Size = New System.Drawing.Size(587, 57)
        Me.tbMsg.TabIndex = 19
        '
        'lbFilesToMove
        '
        Me.lbFilesToMove.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lbFilesToMove.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbFilesToMove.FormattingEnabled = True
        Me.lbFilesToMove.IntegralHeight = False
        Me.lbFilesToMove.Location = New System.Drawing.Point(0, 0)
        Me.lbFilesToMove.Name = "lbFilesToMove"
        Me.lbFilesToMove.Size = New System.Drawing.Size(587, 70)
        Me.lbFilesToMove.TabIndex = 10
        '
        'chbAutoReconnect
        '
        Me.chbAutoReconnect.AutoSize = True
        Me.chbAutoReconnect.Location = New System.Drawing.Point(356, 40)
        Me.chbAutoReconnect.Name = "chbAutoReconnect"
        Me.chbAutoReconnect.Size = New System.Drawing.Size(101, 17)
        Me.chbAutoReconnect.TabIndex = 20
        Me.chbAutoReconnect.Text = "AutoReconnect"
        Me.chbAutoReconnect.UseVisualStyleBackColor = True
        '
        'cbReconnect
        '
        Me.cbReconnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbReconnect.BackColor = System.Drawing.SystemColors.Control
        Me.cbReconnect.Location = New System.Drawing.Point(468, 92)
        Me.cbReconnect.Name = "cbReconnect"
        Me.cbReconnect.Size = New System.Drawing.Size(119, 24)
        Me.cbReconnect.TabIndex = 21
        Me.cbReconnect.TabStop = False
        Me.cbReconnect.Text = "Reconnect"
        Me.cbReconnect.UseVisualStyleBackColor = False
        '
        'cbShowSystemMonitor
        '
        Me.cbShowSystemMonitor.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbShowSystemMonitor.BackColor = System.Drawing.SystemColors.Control
        Me.cbShowSystemMonitor.Cursor = System.Windows.Forms.Cursors.Default
        Me.cbShowSystemMonitor.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.cbShowSystemMonitor.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbShowSystemMonitor.Image = CType(resources.GetObject("cbShowSystemMonitor.Image"), System.Drawing.Image)
        Me.cbShowSystemMonitor.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cbShowSystemMonitor.Location = New System.Drawing.Point(468, 23)
        Me.cbShowSystemMonitor.Margin = New System.Windows.Forms.Padding(2)
        Me.cbShowSystemMonitor.Name = "cbShowSystemMonitor"
        Me.cbShowSystemMonitor.Size = New System.Drawing.Size(119, 24)
        Me.cbShowSystemMonitor.TabIndex = 165
        Me.cbShowSystemMonitor.TabStop = False
        Me.cbShowSystemMonitor.Tag = ""
        Me.cbShowSystemMonitor.Text = "SystemMonitor"
        Me.cbShowSystemMonitor.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cbShowSystemMonitor.UseVisualStyleBackColor = False
        '
        'pbOemLogo
        '
        Me.pbOemLogo.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbOemLogo.BackColor = System.Drawing.SystemColors.Control
        Me.pbOemLogo.Cursor = System.Windows.Forms.Cursors.Default
        Me.pbOemLogo.ForeColor = System.Drawing.SystemColors.WindowText
        Me.pbOemLogo.Image = CType(resources.GetObject("pbOemLogo.Image"), System.Drawing.Image)
        Me.pbOemLogo.Location = New System.Drawing.Point(291, 78)
        Me.pbOemLogo.Name = "pbOemLogo"
        Me.pbOemLogo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.pbOemLogo.Size = New System.Drawing.Size(177, 38)
        Me.pbOemLogo.TabIndex = 166
        Me.pbOemLogo.TabStop = False
        Me.pbOemLogo.Tag = ";#4#"
        '
        'tbRoutineCallIntervalMin
        '
        Me.tbRoutineCallIntervalMin.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbRoutineCallIntervalMin.Location = New System.Drawing.Point(548, 119)
        Me.tbRoutineCallIntervalMin.MaxLength = 5
        Me.tbRoutineCallIntervalMin.Name = "tbRoutineCallIntervalMin"
        Me.tbRoutineCallIntervalMin.Size = New System.Drawing.Size(39, 20)
        Me.tbRoutineCallIntervalMin.TabIndex = 169
        Me.tbRoutineCallIntervalMin.Text = "1"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(-2, 122)
        Me.Label5.Margin = New System.Windows.Forms.Padding(0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(375, 13)
        Me.Label5.TabIndex = 168
        Me.Label5.Text = "Verzeichnis, in dem Routine- und Fehlermeldungen gespeichert werden sollen:"
        '
        'tbTargetDirForStatusMsgFiles
        '
        Me.tbTargetDirForStatusMsgFiles.AllowDrop = True
        Me.tbTargetDirForStatusMsgFiles.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbTargetDirForStatusMsgFiles.Location = New System.Drawing.Point(0, 136)
        Me.tbTargetDirForStatusMsgFiles.Margin = New System.Windows.Forms.Padding(0)
        Me.tbTargetDirForStatusMsgFiles.Name = "tbTargetDirForStatusMsgFiles"
        Me.tbTargetDirForStatusMsgFiles.Size = New System.Drawing.Size(587, 20)
        Me.tbTargetDirForStatusMsgFiles.TabIndex = 167
        '
        'Label6
        '
        Me.Label6.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label6.Location = New System.Drawing.Point(382, 120)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(169, 16)
        Me.Label6.TabIndex = 170
        Me.Label6.Text = "Routinemeldungen Intervall [min]:"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(587, 288)
        Me.Controls.Add(Me.pbOemLogo)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.tbSrcPath)
        Me.Controls.Add(Me.labClock)
        Me.Controls.Add(Me.tbRoutineCallIntervalMin)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.tbTargetDirForStatusMsgFiles)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.cbShowSystemMonitor)
        Me.Controls.Add(Me.cbReconnect)
        Me.Controls.Add(Me.chbAutoReconnect)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.LedArray)
        Me.Controls.Add(Me.labLastDirSync)
        Me.Controls.Add(Me.labLastFileSync)
        Me.Controls.Add(Me.cbShowPendingObjects)
        Me.Controls.Add(Me.chbSyncDirs)
        Me.Controls.Add(Me.cbShowHelp)
        Me.Controls.Add(Me.labDst)
        Me.Controls.Add(Me.labSrc)
        Me.Controls.Add(Me.chbMoveFiles)
        Me.Controls.Add(Me.cbObjMgr)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.tbDstPath)
        Me.Controls.Add(Me.cbShowLog)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.Text = " Melnorel FileMover"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        CType(Me.pbOemLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tbSrcPath As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cbShowLog As AccVbLib.ctlUnselectableButton
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents tbDstPath As System.Windows.Forms.TextBox
    Friend WithEvents cbObjMgr As AccVbLib.ctlUnselectableButton
    Friend WithEvents chbMoveFiles As System.Windows.Forms.CheckBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents labSrc As System.Windows.Forms.Label
    Friend WithEvents labDst As System.Windows.Forms.Label
    Friend WithEvents cbShowHelp As AccVbLib.ctlUnselectableButton
    Friend WithEvents chbSyncDirs As System.Windows.Forms.CheckBox
    Friend WithEvents cbShowPendingObjects As AccVbLib.ctlUnselectableButton
    Friend WithEvents labLastFileSync As System.Windows.Forms.Label
    Friend WithEvents labLastDirSync As System.Windows.Forms.Label
    Friend WithEvents LedArray As AccVbLib.ctlLedArray
    Friend WithEvents labClock As System.Windows.Forms.Label
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents lbFilesToMove As System.Windows.Forms.ListBox
    Friend WithEvents chbAutoReconnect As System.Windows.Forms.CheckBox
    Friend WithEvents cbReconnect As AccVbLib.ctlUnselectableButton
    Public WithEvents cbShowSystemMonitor As System.Windows.Forms.Button
    Public WithEvents pbOemLogo As System.Windows.Forms.PictureBox
    Friend WithEvents tbRoutineCallIntervalMin As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents tbTargetDirForStatusMsgFiles As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Private WithEvents tbMsg As System.Windows.Forms.TextBox

End Class
