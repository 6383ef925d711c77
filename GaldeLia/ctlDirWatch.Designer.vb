<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class ctlDirWatch
#Region "Windows Form Designer generated code "
    Private components As System.ComponentModel.IContainer

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.tbError = New System.Windows.Forms.TextBox()
        Me.tbThreshold = New System.Windows.Forms.TextBox()
        Me.tbFreeMem = New System.Windows.Forms.TextBox()
        Me.tbCapacity = New System.Windows.Forms.TextBox()
        Me.tbPath = New System.Windows.Forms.TextBox()
        Me.lab = New System.Windows.Forms.Label()
        Me.pb = New System.Windows.Forms.Panel()
        Me.SuspendLayout()
        '
        'tbError
        '
        Me.tbError.AcceptsReturn = True
        Me.tbError.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.tbError.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbError.ForeColor = System.Drawing.SystemColors.WindowText
        Me.tbError.Location = New System.Drawing.Point(387, 0)
        Me.tbError.Margin = New System.Windows.Forms.Padding(0)
        Me.tbError.MaxLength = 0
        Me.tbError.Name = "tbError"
        Me.tbError.ReadOnly = True
        Me.tbError.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tbError.Size = New System.Drawing.Size(358, 20)
        Me.tbError.TabIndex = 6
        Me.tbError.TabStop = False
        Me.tbError.Text = "Fehlermeldung der Dateipfadüberwachung"
        Me.ToolTip1.SetToolTip(Me.tbError, "Gesamtspeicherkapazität des angegebenen Laufwerks in Gigabyte.")
        Me.tbError.Visible = False
        '
        'tbThreshold
        '
        Me.tbThreshold.AcceptsReturn = True
        Me.tbThreshold.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbThreshold.BackColor = System.Drawing.SystemColors.Window
        Me.tbThreshold.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbThreshold.ForeColor = System.Drawing.SystemColors.WindowText
        Me.tbThreshold.Location = New System.Drawing.Point(505, 0)
        Me.tbThreshold.Margin = New System.Windows.Forms.Padding(0)
        Me.tbThreshold.MaxLength = 0
        Me.tbThreshold.Name = "tbThreshold"
        Me.tbThreshold.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tbThreshold.Size = New System.Drawing.Size(60, 20)
        Me.tbThreshold.TabIndex = 3
        Me.tbThreshold.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tbFreeMem
        '
        Me.tbFreeMem.AcceptsReturn = True
        Me.tbFreeMem.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbFreeMem.BackColor = System.Drawing.SystemColors.Window
        Me.tbFreeMem.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbFreeMem.ForeColor = System.Drawing.SystemColors.WindowText
        Me.tbFreeMem.Location = New System.Drawing.Point(445, 0)
        Me.tbFreeMem.Margin = New System.Windows.Forms.Padding(0)
        Me.tbFreeMem.MaxLength = 0
        Me.tbFreeMem.Name = "tbFreeMem"
        Me.tbFreeMem.ReadOnly = True
        Me.tbFreeMem.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tbFreeMem.Size = New System.Drawing.Size(60, 20)
        Me.tbFreeMem.TabIndex = 2
        Me.tbFreeMem.TabStop = False
        Me.tbFreeMem.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tbCapacity
        '
        Me.tbCapacity.AcceptsReturn = True
        Me.tbCapacity.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbCapacity.BackColor = System.Drawing.SystemColors.Window
        Me.tbCapacity.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbCapacity.ForeColor = System.Drawing.SystemColors.WindowText
        Me.tbCapacity.Location = New System.Drawing.Point(385, 0)
        Me.tbCapacity.Margin = New System.Windows.Forms.Padding(0)
        Me.tbCapacity.MaxLength = 0
        Me.tbCapacity.Name = "tbCapacity"
        Me.tbCapacity.ReadOnly = True
        Me.tbCapacity.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tbCapacity.Size = New System.Drawing.Size(60, 20)
        Me.tbCapacity.TabIndex = 1
        Me.tbCapacity.TabStop = False
        Me.tbCapacity.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tbPath
        '
        Me.tbPath.AcceptsReturn = True
        Me.tbPath.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbPath.BackColor = System.Drawing.SystemColors.Window
        Me.tbPath.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbPath.ForeColor = System.Drawing.SystemColors.WindowText
        Me.tbPath.Location = New System.Drawing.Point(120, 0)
        Me.tbPath.Margin = New System.Windows.Forms.Padding(0)
        Me.tbPath.MaxLength = 0
        Me.tbPath.Name = "tbPath"
        Me.tbPath.ReadOnly = True
        Me.tbPath.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tbPath.Size = New System.Drawing.Size(265, 20)
        Me.tbPath.TabIndex = 0
        Me.tbPath.TabStop = False
        '
        'lab
        '
        Me.lab.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lab.BackColor = System.Drawing.SystemColors.Control
        Me.lab.Cursor = System.Windows.Forms.Cursors.Default
        Me.lab.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lab.Location = New System.Drawing.Point(0, 3)
        Me.lab.Margin = New System.Windows.Forms.Padding(0)
        Me.lab.Name = "lab"
        Me.lab.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lab.Size = New System.Drawing.Size(120, 17)
        Me.lab.TabIndex = 5
        Me.lab.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'pb
        '
        Me.pb.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pb.BackColor = System.Drawing.SystemColors.Control
        Me.pb.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pb.Location = New System.Drawing.Point(565, 0)
        Me.pb.Margin = New System.Windows.Forms.Padding(0)
        Me.pb.Name = "pb"
        Me.pb.Size = New System.Drawing.Size(180, 20)
        Me.pb.TabIndex = 7
        '
        'ctlDirWatch
        '
        Me.Controls.Add(Me.tbThreshold)
        Me.Controls.Add(Me.tbFreeMem)
        Me.Controls.Add(Me.tbCapacity)
        Me.Controls.Add(Me.tbPath)
        Me.Controls.Add(Me.lab)
        Me.Controls.Add(Me.pb)
        Me.Controls.Add(Me.tbError)
        Me.Name = "ctlDirWatch"
        Me.Size = New System.Drawing.Size(745, 20)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents tbError As System.Windows.Forms.TextBox
    Friend WithEvents tbThreshold As System.Windows.Forms.TextBox
    Friend WithEvents tbFreeMem As System.Windows.Forms.TextBox
    Friend WithEvents tbCapacity As System.Windows.Forms.TextBox
    Friend WithEvents tbPath As System.Windows.Forms.TextBox
    Friend WithEvents lab As System.Windows.Forms.Label
    Friend WithEvents pb As System.Windows.Forms.Panel
#End Region
End Class
