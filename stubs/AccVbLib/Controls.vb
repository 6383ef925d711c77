' Stand-in for the maker's base library AccVbLib: the controls the forms use (LED, LED array, a
' button that takes no focus) and the popup text window.
Namespace AccVbLib

    Public Class ctlLed
        Inherits Control

        Public Enum LEDSTATUS
            LEDSTATUS_OFF = 0
            LEDSTATUS_GREEN
            LEDSTATUS_YELLOW
            LEDSTATUS_DISCONNECTED
        End Enum

        Private m_eStat As LEDSTATUS = LEDSTATUS.LEDSTATUS_OFF

        Public Sub New()
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
            Size = New Size(14, 14)
        End Sub

        ''' <summary>
        ''' The current state; bReset sets it back to off after reading.
        ''' </summary>
        Public Function LedStat(Optional ByVal bReset As Boolean = False) As LEDSTATUS
            LedStat = m_eStat
            If bReset Then SetStat(LEDSTATUS.LEDSTATUS_OFF)
        End Function

        Public Sub SetStat(ByVal eStat As LEDSTATUS)
            If m_eStat = eStat Then Exit Sub
            m_eStat = eStat
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim c As Color
            Select Case m_eStat
                Case LEDSTATUS.LEDSTATUS_GREEN : c = Color.Lime
                Case LEDSTATUS.LEDSTATUS_YELLOW : c = Color.Yellow
                Case LEDSTATUS.LEDSTATUS_DISCONNECTED : c = Color.DarkRed
                Case Else : c = Color.Gray
            End Select
            e.Graphics.Clear(If(Parent IsNot Nothing, Parent.BackColor, BackColor))
            Using br As New SolidBrush(c)
                e.Graphics.FillEllipse(br, 1, 1, Math.Min(Width, Height) - 3, Math.Min(Width, Height) - 3)
            End Using
            e.Graphics.DrawEllipse(Pens.Black, 1, 1, Math.Min(Width, Height) - 3, Math.Min(Width, Height) - 3)
        End Sub
    End Class

    ''' <summary>
    ''' LEDs in Rows x Columns; each caption shows as the LED's tooltip.
    ''' </summary>
    Public Class ctlLedArray
        Inherits UserControl

        Private ReadOnly m_loLeds As New List(Of ctlLed)
        Private ReadOnly m_oToolTip As New ToolTip
        Private m_iRows As Integer = 1
        Private m_iColumns As Integer = 1

        Public Sub New(ByVal iRows As Integer, ByVal iColumns As Integer)
            If iRows > 0 Then m_iRows = iRows
            If iColumns > 0 Then m_iColumns = iColumns
            BuildLeds()
        End Sub

        Public Property Rows As Integer
            Get
                Return m_iRows
            End Get
            Set(value As Integer)
                m_iRows = Math.Max(1, value) : BuildLeds()
            End Set
        End Property

        Public Property Columns As Integer
            Get
                Return m_iColumns
            End Get
            Set(value As Integer)
                m_iColumns = Math.Max(1, value) : BuildLeds()
            End Set
        End Property

        Private Sub BuildLeds()
            Do While m_loLeds.Count < m_iRows * m_iColumns
                Dim o As New ctlLed
                m_loLeds.Add(o)
                Controls.Add(o)
            Loop
            Do While m_loLeds.Count > m_iRows * m_iColumns
                Controls.Remove(m_loLeds(m_loLeds.Count - 1))
                m_loLeds.RemoveAt(m_loLeds.Count - 1)
            Loop
            PlaceLeds()
        End Sub

        Private Sub PlaceLeds()
            Dim iW As Integer = Math.Max(1, ClientSize.Width \ m_iColumns)
            Dim iH As Integer = Math.Max(1, ClientSize.Height \ m_iRows)
            For i As Integer = 0 To m_loLeds.Count - 1
                m_loLeds(i).SetBounds((i Mod m_iColumns) * iW, (i \ m_iColumns) * iH, iW, iH)
            Next
        End Sub

        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            PlaceLeds()
        End Sub

        Public ReadOnly Property Led(ByVal iIdx As Integer) As ctlLed
            Get
                Return m_loLeds(iIdx)
            End Get
        End Property

        Public Sub SetLedCaption(ByVal iIdx As Integer, ByVal sCaption As String)
            m_oToolTip.SetToolTip(m_loLeds(iIdx), sCaption)
        End Sub

        Public Sub SetLedStat(ByVal iIdx As Integer, ByVal eStat As ctlLed.LEDSTATUS, Optional ByVal bBlink As Boolean = False)
            m_loLeds(iIdx).SetStat(eStat)
        End Sub
    End Class

    Public Class ctlUnselectableButton
        Inherits Button

        Public Sub New()
            SetStyle(ControlStyles.Selectable, False)
        End Sub
    End Class

    ''' <summary>
    ''' A text window whose links raise evLinkClicked.
    ''' </summary>
    Public Class frmPopupMsg
        Inherits AccVbForm

        Public Event evLinkClicked(ByVal sender As Object, ByVal e As LinkClickedEventArgs)

        Public WithEvents rtb As New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True, .DetectUrls = True}

        Public Sub New()
            Controls.Add(rtb)
        End Sub

        Private Sub rtb_LinkClicked(sender As Object, e As LinkClickedEventArgs) Handles rtb.LinkClicked
            RaiseEvent evLinkClicked(Me, e)
        End Sub
    End Class

End Namespace
