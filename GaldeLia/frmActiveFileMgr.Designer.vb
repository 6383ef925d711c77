<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmActiveFileMgr
    Inherits AccVbLib.AccVbForm

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmActiveFileMgr))
        Me.lb = New System.Windows.Forms.ListBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.labStatus = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        ' 
        ' lb
        ' 
        Me.lb.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lb.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb.FormattingEnabled = True
        Me.lb.IntegralHeight = False
        Me.lb.Location = New System.Drawing.Point(0, 0)
        Me.lb.Name = "lb"
        Me.lb.Size = New System.Drawing.Size(584, 261)
        Me.lb.TabIndex = 0
        ' 
        ' Timer1
        ' 
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 1000
        ' 
        ' labStatus
        ' 
        Me.labStatus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.labStatus.BackColor = System.Drawing.SystemColors.Window
        Me.labStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 21.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        Me.labStatus.Location = New System.Drawing.Point(0, 224)
        Me.labStatus.Name = "labStatus"
        Me.labStatus.Size = New System.Drawing.Size(557, 37)
        Me.labStatus.TabIndex = 1
        Me.labStatus.Text = "Dateien speichern..."
        Me.labStatus.Visible = False
        ' 
        ' frmActiveFileMgr
        ' 
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6F, 13F)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(584, 261)
        Me.Controls.Add(Me.labStatus)
        Me.Controls.Add(Me.lb)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmActiveFileMgr"
        Me.Text = "ActiveFileMgr"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Public WithEvents lb As System.Windows.Forms.ListBox
    Public WithEvents labStatus As System.Windows.Forms.Label
End Class
