Imports System.ComponentModel
Imports System.Drawing.Drawing2D

''' <summary>
''' A flat horizontal slider: a track with a filled part and a round knob, and optionally the value
''' as text at the right. Clicks, drags, the arrow and page keys, Home/End and the wheel move it.
''' </summary>
<DefaultEvent("ValueChanged")>
Public Class Slider
    Inherits Control
    Implements IThemed

    ''' <summary>
    ''' The range starts as 0 to 100 with Value 0; the setters below keep Minimum no greater than
    ''' Maximum.
    ''' </summary>
    Private _minimum As Integer
    Private _maximum As Integer = 100
    Private _value As Integer
    ''' <summary>
    ''' Set while the mouse is over the control; together with _dragging it enlarges the knob and
    ''' switches the fill to PrimaryHover.
    ''' </summary>
    Private _hover As Boolean
    Private _dragging As Boolean

    ''' <summary>Raised on every change of Value, from code or from the user.</summary>
    Public Event ValueChanged As EventHandler
    ''' <summary>Raised only when the user moves the slider.</summary>
    Public Event Scroll As EventHandler

    Public Property SmallChange As Integer = 1
    Public Property LargeChange As Integer = 10
    Public Property ShowValue As Boolean
    ''' <summary>Formats the value shown beside the track; without it the plain number.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ValueFormat As Func(Of Integer, String)

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or ControlStyles.Selectable Or ControlStyles.SupportsTransparentBackColor, True)
        Cursor = Cursors.Hand
        Font = Fonts.Body
        Height = 30
        Width = 200
        TabStop = True
    End Sub

    Public Property Minimum As Integer
        Get
            Return _minimum
        End Get
        Set(v As Integer)
            ' Raising Minimum above Maximum drags Maximum up with it, so the range is never
            ' inverted.
            _minimum = v
            If _maximum < v Then _maximum = v
            ' Reassigning Value re-clamps it into the new range. For example, with the range
            ' 0..100 and Value 50, setting Minimum to 150 makes the range 150..150, sets Value to
            ' 150 and raises ValueChanged.
            Value = _value
        End Set
    End Property

    Public Property Maximum As Integer
        Get
            Return _maximum
        End Get
        Set(v As Integer)
            _maximum = v
            ' This mirrors the Minimum setter: lowering Maximum below Minimum drags Minimum down.
            If _minimum > v Then _minimum = v
            Value = _value
        End Set
    End Property

    ''' <summary>Always held within Minimum..Maximum.</summary>
    Public Property Value As Integer
        Get
            Return _value
        End Get
        Set(v As Integer)
            ' The value is clamped before it is compared, so a value outside the range lands on
            ' the nearest end.
            v = Math.Max(_minimum, Math.Min(_maximum, v))
            ' An unchanged value returns here, so there is no repaint and no ValueChanged. This
            ' also covers a value that clamps back to the current one.
            If v = _value Then Return
            _value = v
            Invalidate()
            RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End Set
    End Property

    ''' <summary>A change made by the user: raises Scroll after ValueChanged when Value moved.</summary>
    Private Sub UserSet(v As Integer)
        Dim before = _value
        Value = v
        ' Scroll is raised only when the clamp let the value move. At Maximum, pressing Right
        ' raises neither event.
        If _value <> before Then RaiseEvent Scroll(Me, EventArgs.Empty)
    End Sub

    Public Sub ApplyTheme(p As Palette) Implements IThemed.ApplyTheme
        Invalidate()
    End Sub

    Public ReadOnly Property ThemeChildren As Boolean Implements IThemed.ThemeChildren
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property TextWidth As Integer
        Get
            ' When ShowValue is on, Dpi.Px(Me, 64) is reserved at the right for the text, and
            ' Track shrinks by that much.
            Return If(ShowValue, Dpi.Px(Me, 64), 0)
        End Get
    End Property

    ''' <summary>The span the knob's centre runs along, inset by the knob's radius.</summary>
    Private ReadOnly Property Track As Rectangle
        Get
            Dim r = Dpi.Px(Me, 8)
            ' The rectangle has zero height and lies on the vertical middle. Its width is at least
            ' 1, so ValueAt never divides by zero. With r = 8, Width 200 and no text, the track
            ' runs from x 8 to x 192, a width of 184.
            Return New Rectangle(r, Height \ 2, Math.Max(1, Width - TextWidth - 2 * r), 0)
        End Get
    End Property

    Private Function ValueAt(x As Integer) As Integer
        Dim t = Track
        ' Clicks left or right of the track clamp to the fraction 0 or 1.
        Dim fraction = Math.Max(0.0, Math.Min(1.0, (x - t.X) / CDbl(t.Width)))
        Dim v = _minimum + fraction * (_maximum - _minimum)
        ' Whole steps of SmallChange, so the try-out time lands on quarter hours.
        Dim stepSize = Math.Max(1, SmallChange)
        ' Tracing the snap: with the range 0..100, SmallChange 15 and the track above, x = 100
        ' gives a fraction of 0.5 and v = 50. Then 50 / 15 = 3.33 rounds to 3, giving 45. At the
        ' far end, 100 / 15 rounds to 7, giving 105, which the Value setter clamps to 100.
        Return _minimum + CInt(Math.Round((v - _minimum) / stepSize)) * stepSize
    End Function

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Any button focuses the slider so the keys below reach it, but only the left button moves
        ' it.
        Focus()
        If e.Button <> MouseButtons.Left Then Return
        ' Dragging continues through OnMouseMove until OnMouseUp clears the flag.
        _dragging = True
        UserSet(ValueAt(e.X))
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If _dragging Then UserSet(ValueAt(e.X))
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        _dragging = False
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        ' Each wheel event moves one SmallChange, whatever the size of Delta.
        UserSet(_value + If(e.Delta > 0, SmallChange, -SmallChange))
    End Sub

    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        ' Modifiers are masked off, so Shift or Ctrl with an arrow key is also kept as input for
        ' OnKeyDown instead of moving focus.
        Select Case keyData And Not Keys.Modifiers
            Case Keys.Left, Keys.Right, Keys.Up, Keys.Down, Keys.PageUp, Keys.PageDown, Keys.Home, Keys.End
                Return True
        End Select
        Return MyBase.IsInputKey(keyData)
    End Function

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        Select Case e.KeyCode
            Case Keys.Right, Keys.Up : UserSet(_value + SmallChange)
            Case Keys.Left, Keys.Down : UserSet(_value - SmallChange)
            Case Keys.PageUp : UserSet(_value + LargeChange)
            Case Keys.PageDown : UserSet(_value - LargeChange)
            Case Keys.Home : UserSet(_minimum)
            Case Keys.End : UserSet(_maximum)
            ' Other keys return before Handled is set, so they pass on unhandled.
            Case Else : Return
        End Select
        e.Handled = True
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        _hover = True
        Invalidate()
        MyBase.OnMouseEnter(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        _hover = False
        Invalidate()
        MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnGotFocus(e As EventArgs)
        MyBase.OnGotFocus(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnLostFocus(e As EventArgs)
        MyBase.OnLostFocus(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim p = ThemeManager.Current
        Dim g = e.Graphics
        ' Clearing with the parent's back colour makes the slider blend into whatever it sits on.
        g.Clear(Draw.ParentBack(Me))
        g.SmoothingMode = SmoothingMode.AntiAlias

        Dim t = Track
        Dim trackH = Dpi.Px(Me, 4)
        ' An empty range (Minimum = Maximum) draws the knob at the track's start instead of
        ' dividing by zero.
        Dim fraction = If(_maximum > _minimum, (_value - _minimum) / CDbl(_maximum - _minimum), 0)
        ' For example, Value 25 in 0..100 on the track from 8 to 192 puts the knob at 8 + 0.25 ×
        ' 184 = 54.
        Dim knobX = CSng(t.X + fraction * t.Width)
        Dim fill = If(Enabled, If(_hover OrElse _dragging, p.PrimaryHover, p.Primary), p.Disabled)
        Using tb = Draw.RoundedRect(New RectangleF(t.X, t.Y - trackH / 2.0F, t.Width, trackH), trackH / 2.0F),
              br As New SolidBrush(p.Border)
            g.FillPath(br, tb)
        End Using
        ' The filled part is at least trackH wide, so at Minimum it still shows as a round dot.
        Using fb = Draw.RoundedRect(New RectangleF(t.X, t.Y - trackH / 2.0F, Math.Max(trackH, knobX - t.X), trackH), trackH / 2.0F),
              br As New SolidBrush(fill)
            g.FillPath(br, fb)
        End Using

        Dim knob = Dpi.Px(Me, If(_hover OrElse _dragging, 16, 14))
        Dim knobRect As New RectangleF(knobX - knob / 2.0F, t.Y - knob / 2.0F, knob, knob)
        Using br As New SolidBrush(fill), pen As New Pen(Color.White, 2.0F)
            g.FillEllipse(br, knobRect)
            g.DrawEllipse(pen, knobRect)
        End Using
        ' The focus ring sits 3 px outside the knob.
        If Focused AndAlso ShowFocusCues Then
            Using pen As New Pen(p.Primary, 1.0F)
                g.DrawEllipse(pen, RectangleF.Inflate(knobRect, 3, 3))
            End Using
        End If

        If ShowValue Then
            ' Without ValueFormat, the plain number is shown.
            Dim text = If(ValueFormat Is Nothing, _value.ToString(), ValueFormat(_value))
            TextRenderer.DrawText(g, text, Font, New Rectangle(Width - TextWidth, 0, TextWidth, Height),
                                  If(Enabled, p.Ink, p.Disabled), TextFormatFlags.Right Or TextFormatFlags.VerticalCenter)
        End If
    End Sub
End Class
