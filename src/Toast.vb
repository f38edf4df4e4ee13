''' <summary>A small non-activating toast window.</summary>
Public NotInheritable Class Toast
    Inherits Form

    Private ReadOnly _kind As ToastKind
    Private ReadOnly _message As String
    Private ReadOnly _timer As New Timer()
    ''' <summary>
    ''' Signed opacity change per timer tick: positive while fading in or holding, negative once
    ''' fade-out has begun; the hold countdown and the click handler both switch it negative.
    ''' </summary>
    Private _opacityStep As Double = 0.1

    Private Sub New(message As String, kind As ToastKind, durationMs As Integer)
        _kind = kind
        _message = message
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        TopMost = True
        Opacity = 0.0
        Font = Fonts.Body
        ' The message wraps at 360 pixels; the window is that text plus room for the strip, icon
        ' and padding, but never smaller than 260 by 56 scaled pixels.
        Dim textSize = TextRenderer.MeasureText(message, Font, New Size(360, 0), TextFormatFlags.WordBreak)
        Size = New Size(Math.Max(Dpi.Px(Me, 260), textSize.Width + Dpi.Px(Me, 76)),
                        Math.Max(Dpi.Px(Me, 56), textSize.Height + Dpi.Px(Me, 32)))
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
        _timer.Interval = 20
        Dim elapsed = 0
        ' Each 20 ms tick runs one phase: fade in by 0.1 until opaque (10 ticks), then count held
        ' time up to durationMs, then fade out by 0.08 until transparent and close. With the
        ' default 3500 ms, the hold lasts 175 ticks.
        AddHandler _timer.Tick, Sub()
                                    If Opacity < 1.0 AndAlso _opacityStep > 0 Then
                                        Opacity = Math.Min(1.0, Opacity + _opacityStep)
                                    ElseIf _opacityStep > 0 Then
                                        elapsed += _timer.Interval
                                        If elapsed >= durationMs Then _opacityStep = -0.08
                                    Else
                                        Opacity = Math.Max(0.0, Opacity + _opacityStep)
                                        If Opacity <= 0 Then
                                            _timer.Stop()
                                            Close()
                                        End If
                                    End If
                                End Sub
        ' A click fades out in steps of 0.2; if clicked during fade-in, the negative step sends
        ' the next tick straight into the fade-out branch.
        AddHandler Click, Sub() _opacityStep = -0.2
    End Sub

    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    Public Shared Overloads Sub Show(owner As Form, message As String, Optional kind As ToastKind = ToastKind.Info,
                           Optional durationMs As Integer = 3500)
        If owner Is Nothing OrElse owner.IsDisposed Then Return
        Dim toast As New Toast(message, kind, durationMs)
        Dim work = Screen.FromControl(owner).WorkingArea
        Dim o = owner.RectangleToScreen(owner.ClientRectangle)
        Dim gap = Dpi.Px(toast, 20)
        ' On each axis the toast sits 20 scaled pixels inside whichever edge is nearer: the
        ' owner's client area or the screen's working area.
        Dim x = Math.Min(o.Right, work.Right) - toast.Width - gap
        Dim y = Math.Min(o.Bottom, work.Bottom) - toast.Height - gap
        toast.Location = New Point(x, y)
        toast.Show(CType(owner, IWin32Window))
        ' The timer starts only after Show, so the fade begins from the zero opacity set in the
        ' constructor.
        toast._timer.Start()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim p = ThemeManager.Current
        Dim g = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Dim strip As Color
        Dim iconGlyph As String
        ' Error reuses the warning glyph but takes the danger colour; Info and any other kind fall
        ' to the primary colour and info glyph.
        Select Case _kind
            Case ToastKind.Success
                strip = p.Success
                iconGlyph = Glyphs.Accept
            Case ToastKind.Warning
                strip = p.Warning
                iconGlyph = Glyphs.Warning
            Case ToastKind.Error
                strip = p.Danger
                iconGlyph = Glyphs.Warning
            Case Else
                strip = p.Primary
                iconGlyph = Glyphs.Info
        End Select

        g.Clear(p.Surface)
        Using borderPen = New Pen(p.Border)
            g.DrawRectangle(borderPen, 0, 0, Width - 1, Height - 1)
        End Using
        Using br = New SolidBrush(strip)
            g.FillRectangle(br, 0, 0, Dpi.Px(Me, 4), Height)
        End Using
        ' The icon is skipped when the icon font is unavailable; the message rectangle keeps its
        ' place either way.
        If Fonts.IconLarge IsNot Nothing Then
            TextRenderer.DrawText(g, iconGlyph, Fonts.IconLarge,
                New Rectangle(Dpi.Px(Me, 14), 0, Dpi.Px(Me, 32), Height), strip,
                TextFormatFlags.VerticalCenter Or TextFormatFlags.HorizontalCenter)
        End If
        ' The text area starts 54 scaled pixels in and ends 12 before the right edge.
        TextRenderer.DrawText(g, _message, Font,
            New Rectangle(Dpi.Px(Me, 54), 0, Width - Dpi.Px(Me, 66), Height), p.Ink,
            TextFormatFlags.WordBreak Or TextFormatFlags.VerticalCenter)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then _timer.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
