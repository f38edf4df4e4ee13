Imports System.Drawing.Drawing2D

''' <summary>
''' Up/down spinner for a clock time in the settings-card style: a
''' filled rounded field with a separated −/+ column on each side, larger
''' fonts. Click a button to step once, or hold it to repeat, faster after the
''' first pause; the mouse wheel and arrow keys step too.
''' The stored value is in minutes after midnight by the clock:
''' midnight = 0, up to 23:59. Typing digits with focus fills the field from
''' the right – press Enter or Tab and it settles, so typing "20" and
''' tabbing on reads it as 20:00.
''' </summary>
<System.ComponentModel.DefaultEvent(NameOf(TimeStepper.ValueChanged))>
Public Class TimeStepper
    Inherits Control
    Implements IThemed

    Private _minutes As Integer
    Private _hover As Integer = -1   ' 0 = leftmost stepper, 2 = right one
    Private _pressed As Integer = -1 ' which action is actually working away
    Private _typed As String = ""    ' digits entered so far, awaiting Enter/Tab
    Private ReadOnly _repeat As New Timer With {.Interval = 400}
    Private ReadOnly _typeTimeout As New Timer With {.Interval = 1500}

    Public Event ValueChanged As EventHandler
    Public Property StepMinutes As Integer = 5

    Public Sub New()
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or
                 ControlStyles.Selectable Or ControlStyles.StandardClick, True)
        TabStop = True
        Size = New Size(150, 36)
        Font = New Font("Segoe UI Semibold", 12)
        AddHandler _repeat.Tick, Sub() RepeatTick()
        AddHandler _typeTimeout.Tick, Sub()
                                          _typeTimeout.Stop()
                                          FinishTyping()
                                      End Sub
    End Sub

    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Minutes As Integer
        Get
            Return _minutes
        End Get
        Set(value As Integer)
            ' Setting from code drops any half-typed digits and raises no ValueChanged; only user
            ' steps and typed entries go through Change, which does raise it.
            _minutes = DaylightSchedule.Wrap(value)
            _typed = ""
            Invalidate()
        End Set
    End Property

    ''' <summary>Steps by <paramref name="delta"/> minutes snapped to the grid,
    ''' so clicking "+" from 20:17 lands on 20:20 not 20:22.</summary>
    Private Sub StepBy(delta As Integer)
        Dim target As Integer
        If delta > 0 Then
            ' Rounds up to the next multiple of the step, so 20:17 (1217) with a step of 5 gives
            ' 1217 \ 5 = 243, then 244 × 5 = 1220 (20:20), and 20:20 itself moves on to 20:25.
            target = (_minutes \ Math.Abs(delta) + 1) * Math.Abs(delta)
        Else
            ' Rounds down to the previous multiple: ceiling(1217 / 5) = 244, then 243 × 5 = 1215
            ' (20:15). From 0 this gives −5, which Change hands to Wrap.
            target = CInt(Math.Ceiling(_minutes / Math.Abs(delta)) - 1) * Math.Abs(delta)
        End If
        Change(target)
    End Sub

    Private Sub Change(value As Integer)
        value = DaylightSchedule.Wrap(value)
        ' No event is raised when the wrapped value is unchanged.
        If value = _minutes Then Return
        _minutes = value
        Invalidate()
        RaiseEvent ValueChanged(Me, EventArgs.Empty)
    End Sub

    Private ReadOnly Property ButtonWidth As Integer
        Get
            ' Buttons are at most as wide as the control is tall, and never wider than 36 logical
            ' pixels.
            Return Math.Min(Height, Dpi.Px(Me, 36))
        End Get
    End Property

    ''' <summary>Which part a point falls within: 0 = decrement button,
    ''' 1 = the time itself, 2 = increment button.</summary>
    Private Function Zone(pt As Point) As Integer
        ' The left zone is tested first, so on a control too narrow for both buttons the overlap
        ' counts as decrement.
        If pt.X < ButtonWidth Then Return 0
        If pt.X >= Width - ButtonWidth Then Return 2
        Return 1
    End Function

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        Dim z = Zone(e.Location)
        If z <> _hover Then
            _hover = z
            Invalidate()
        End If
        Cursor = If(z = 1, Cursors.IBeam, Cursors.Hand)
        MyBase.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        _hover = -1
        Invalidate()
        MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Focus is taken before the button check, so a right-click also moves focus here.
        Focus()   ' so arrows/typing land here
        If e.Button <> MouseButtons.Left Then Return
        _pressed = Zone(e.Location)
        If _pressed = 0 Then StepBy(-StepMinutes)
        If _pressed = 2 Then StepBy(StepMinutes)
        ' The time itself doesn't step; clicking there just takes focus so
        ' digits typed next land here.
        If _pressed <> 1 Then
            ' RepeatTick drops the interval to 70, so each new press must restore the first pause;
            ' otherwise a second hold would start repeating almost at once.
            _repeat.Interval = 400   ' first pause before repeating kicks in
            _repeat.Start()
        End If
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        _repeat.Stop()
        _pressed = -1
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        ' One step per wheel message, however large Delta is.
        StepBy(If(e.Delta > 0, StepMinutes, -StepMinutes))
    End Sub

    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        ' Modifiers are masked off, so Shift+Up and similar combinations also stay with this
        ' control, and OnKeyDown steps on them too.
        Select Case keyData And Not Keys.Modifiers
            Case Keys.Up, Keys.Down, Keys.PageUp, Keys.PageDown
                Return True  ' keep arrows/pages for this control, not form focus
        End Select
        Return MyBase.IsInputKey(keyData)
    End Function

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        Select Case e.KeyCode
            Case Keys.Up
                StepBy(StepMinutes) : e.Handled = True
            Case Keys.Down
                StepBy(-StepMinutes) : e.Handled = True
            Case Keys.PageUp
                ' Page keys move a whole hour without snapping to the grid: 20:17 becomes 21:17.
                Change(_minutes + 60) : e.Handled = True
            Case Keys.PageDown
                Change(_minutes - 60) : e.Handled = True
            Case Keys.Escape
                ' Escape discards pending digits and keeps the current value.
                _typed = "" : Invalidate()
            Case Keys.Enter
                ' Tab settles through OnLostFocus instead.
                FinishTyping()
            Case Keys.Back
                If _typed.Length > 0 Then
                    _typed = _typed.Substring(0, _typed.Length - 1)
                    Invalidate()
                End If
        End Select
    End Sub

    ''' <summary>Digit-by-digit entry: digits shift in from the right, so "2"
    ''' shows as ––:–2 and "203" as –2:03. Settles on Enter/Tab, at the fourth
    ''' digit, or after a second and a half idle.</summary>
    Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
        MyBase.OnKeyPress(e)
        If Not Char.IsDigit(e.KeyChar) Then Return
        _typed &= e.KeyChar
        ' Stopping and restarting makes the 1.5 s idle countdown run from the latest keypress.
        _typeTimeout.Stop()
        _typeTimeout.Start()
        If _typed.Length = 4 Then
            FinishTyping()
        Else
            Invalidate()
        End If
        e.Handled = True
    End Sub

    Private Sub FinishTyping()
        _typeTimeout.Stop()
        ' Pending digits are cleared before Change, so ValueChanged handlers and the repaint
        ' already see the settled value.
        Dim entry = _typed
        _typed = ""
        If entry.Length > 0 Then
            Dim hours, minutes As Integer
            ' One or two digits are whole hours: "7" is 07:00 and "20" is 20:00. Three or four
            ' digits split off the last two as minutes: "930" is 09:30 and "2015" is 20:15.
            If entry.Length <= 2 Then
                hours = CInt(entry) : minutes = 0
            Else
                hours = CInt(entry.Substring(0, entry.Length - 2))
                minutes = CInt(entry.Substring(entry.Length - 2))
            End If
            ' An out-of-range entry such as "75" or "1860" is dropped and the old value stays.
            If hours <= 23 AndAlso minutes <= 59 Then Change(hours * 60 + minutes)
        End If
        ' This always repaints, so rejected digits disappear too.
        Invalidate()
    End Sub

    Protected Overrides Sub OnLostFocus(e As EventArgs)
        MyBase.OnLostFocus(e)
        FinishTyping()
    End Sub

    Protected Overrides Sub OnGotFocus(e As EventArgs)
        MyBase.OnGotFocus(e)
        Invalidate()
    End Sub

    Public Sub ApplyTheme(p As Palette) Implements IThemed.ApplyTheme
        Invalidate()
    End Sub

    Public ReadOnly Property ThemeChildren As Boolean Implements IThemed.ThemeChildren
        Get
            Return False
        End Get
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim p = ThemeManager.Current
        Dim g = e.Graphics
        ' Clearing to the parent's colour makes the corners outside the rounded card match what
        ' lies behind it.
        g.Clear(Draw.ParentBack(Me))
        g.SmoothingMode = SmoothingMode.AntiAlias

        ' The half-pixel offset centres the 1 px outline on pixels; the −1.5 keeps the right and
        ' bottom edges inside the control.
        Dim card As New RectangleF(0.5F, 0.5F, Width - 1.5F, Height - 1.5F)
        Dim radius As Integer = Dpi.Px(Me, 6)
        Using path = Draw.RoundedRect(card, radius)
            Using fill As New SolidBrush(p.InputBack), border As New Pen(If(Focused, p.Primary, p.Border), If(Focused, 1.6F, 1.0F))
                g.FillPath(fill, path)
                For Each side In {0, 2}
                    Dim area As Rectangle
                    If side = 0 Then
                        area = New Rectangle(1, 1, ButtonWidth, Height - 2)
                    Else
                        area = New Rectangle(Width - ButtonWidth - 1, 1, ButtonWidth, Height - 2)
                    End If
                    If _hover = side OrElse _pressed = side Then
                        Dim wash = If(_pressed = side, p.PrimarySoft, p.SurfaceAlt)
                        Dim previous = g.Clip
                        ' The wash is clipped to the rounded path so it does not square off the
                        ' corners; the previous clip is restored afterwards.
                        g.SetClip(path)
                        Using washBrush As New SolidBrush(wash)
                            g.FillRectangle(washBrush, area)
                        End Using
                        g.Clip = previous
                    End If
                    Using f As New Font("Segoe UI Semibold", 13)
                        TextRenderer.DrawText(g, If(side = 0, "−", "+"), f, area,
                            p.Primary, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
                    End Using
                Next
                Using divider As New Pen(p.Border)
                    g.DrawLine(divider, ButtonWidth, 4, ButtonWidth, Height - 5)
                    g.DrawLine(divider, Width - ButtonWidth - 1, 4, Width - ButtonWidth - 1, Height - 5)
                End Using
                ' The border is drawn after the washes and dividers so they never cover it.
                g.DrawPath(border, path)
            End Using
        End Using

        Dim label As String
        If _typed = "" Then
            label = DaylightSchedule.FormatTime(_minutes)
        Else
            ' At paint time there are at most three pending digits, because a fourth settles at
            ' once. Padding to four guarantees index 2 exists: "203" becomes "–203" and then
            ' "–2:03".
            label = _typed.PadLeft(4, "–"c).Insert(2, ":")
        End If
        TextRenderer.DrawText(g, label, Font,
            New Rectangle(ButtonWidth, 0, Width - ButtonWidth * 2, Height), If(_typed = "", p.Ink, p.Primary),
            TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _repeat.Dispose()
            _typeTimeout.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub RepeatTick()
        ' Once held past the first pause, ramp down so long sweeps don't crawl.
        _repeat.Interval = 70
        If _pressed = 0 Then StepBy(-StepMinutes)
        If _pressed = 2 Then StepBy(StepMinutes)
    End Sub
End Class
