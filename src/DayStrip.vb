' Paints a 24-hour strip for one screen by sampling the tint schedule once per pixel column and
' blending each sample over white. Settings are read again on every paint, so changes appear only
' after a repaint, and ApplyTheme simply triggers one. Marker lines and labels every three hours
' are drawn on top after the fill and border.
Imports System.Drawing.Drawing2D

''' <summary>A timeline of the day, midnight at the left and midnight again at
''' the right: each minute drawn in the tint this screen gets then, blended over
''' white by its strength, with ticks for wake time, evening start, bedtime and
''' the current time, and hour labels every three hours below.</summary>
Public Class DayStrip
    Inherits Control
    Implements IThemed

    Public Property ScreenIndex As Integer

    Public Sub New()
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        Height = 64
        Margin = New Padding(0, 4, 0, 8)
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
        g.Clear(Draw.ParentBack(Me))
        Dim s = AppHost.Settings
        Dim tint = s.ColoursFor(ScreenIndex)
        ' The bottom 18 scaled pixels plus 2 are left free for the hour labels, and Width - 1
        ' keeps the right border edge inside the control.
        Dim axis = New Rectangle(0, 0, Width - 1, Height - Dpi.Px(Me, 18) - 2)
        ' Below this size nothing is drawn beyond the cleared background.
        If axis.Width < 10 OrElse axis.Height < 4 Then Return

        For x = 0 To axis.Width - 1
            ' Floating division maps each column to a fraction of the day, so column 240 of a
            ' 480-pixel axis samples the midpoint of the day.
            Dim minute = x / axis.Width * DaylightSchedule.MinutesPerDay, shade = DaylightSchedule.TintAt(minute, s.EveningStart, s.Bedtime, s.WakeTime, s.MorningMinutes, tint)
            Dim blended = Draw.Mix(Color.White, shade.Colour, shade.Strength / 100)
            Using pen As New Pen(blended)
                g.DrawLine(pen, axis.X + x, axis.Y, axis.X + x, axis.Bottom)
            End Using
        Next
        Using pen As New Pen(p.Border)
            g.DrawRectangle(pen, axis)
        End Using

        ' Uses the same minute-to-x scale as the fill so each marker sits on the column shaded for
        ' that minute.
        Dim tick As Action(Of Double, Color, Single) = Sub(minute, colour, thick)
                                                           Dim x = CInt(axis.X + minute / DaylightSchedule.MinutesPerDay * axis.Width)
                                                           Using pen As New Pen(colour, thick)
                                                               g.DrawLine(pen, x, axis.Y, x, axis.Bottom)
                                                           End Using
                                                       End Sub
        tick(s.WakeTime, Color.FromArgb(245, 196, 40), 2)
        tick(s.EveningStart, Color.FromArgb(240, 140, 40), 2)
        tick(s.Bedtime, Color.FromArgb(52, 70, 140), 2)
        ' The now marker only moves when something repaints the control.
        tick(DaylightSchedule.MinuteOfDay(Date.Now), p.Ink, 1.5F)

        Using f As New Font("Segoe UI", 8)
            ' Hour 24 is included, giving nine labels, and Mod 24 prints it as 00 at the right
            ' edge.
            For h = 0 To 24 Step 3
                Dim centreX = CInt(axis.X + h / 24 * axis.Width)
                Dim text = $"{h Mod 24:00}"
                Dim sz = TextRenderer.MeasureText(text, f)
                ' Clamping keeps the first and last labels fully inside the control instead of
                ' half cut off.
                Dim labelX = Math.Max(0, Math.Min(Width - sz.Width, centreX - sz.Width \ 2))
                TextRenderer.DrawText(g, text, f, New Point(labelX, axis.Bottom + 2), p.Muted)
            Next
        End Using
    End Sub
End Class
