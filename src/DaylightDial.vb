Imports System.ComponentModel
Imports System.Drawing.Drawing2D

''' <summary>
''' The 24-hour "Day" dial of the Schedule page: a band painted in the
''' colour the screen will shift to at each minute, three draggable handles
''' (evening start, bedtime, wake) and a hand on the shown minute.
''' Dragging a handle moves that time straight away, and the screen previews
''' the time under the handle while it moves.
''' </summary>
Public Class DaylightDial
    Inherits Control
    Implements IThemed

    ' ---- Minutes 0..1439, measured clockwise with midnight at the bottom. ----
    Private _drag As Marker = Marker.None
    ''' <summary>
    ''' The handle under the pointer while nothing is dragged; it is drawn enlarged.
    ''' </summary>
    Private _hover As Marker = Marker.None

    ' The minute the pointer rests over while hovering the band (no handle
    ' grabbed); -1 when the pointer is elsewhere. The centre readout shows that
    ' time of day and its phase.
    Private _hoverMinute As Double = -1

    ' Repaint every so often so the hand and readout track the time of day.
    Private ReadOnly _clock As New Timer With {.Interval = 20000}

    ''' <summary>
    ''' Raised after a handle is moved, so the form can refresh its readouts.
    ''' </summary>
    Public Event TimesChanged As EventHandler

    ' The screen whose tint this dial shows.
    Public Property ScreenIndex As Integer

    Public Sub New()
        ' ResizeRedraw is needed because every radius derives from the control size. Selectable
        ' with TabStop off lets a click focus the dial without adding it to the tab order.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                ControlStyles.OptimizedDoubleBuffer Or
                ControlStyles.ResizeRedraw Or
                ControlStyles.UserPaint Or
                ControlStyles.Selectable, True)
        TabStop = False
        Size = New Size(340, 340)
        AddHandler _clock.Tick, Sub() Invalidate()
        ' With a 20-second interval the hand lags the clock by at most 20 seconds.
        _clock.Start()
        ' A language switch repaints the dial, so its labels follow the
        ' language.
        Loc.OnChange(Me, Sub() Invalidate())
    End Sub

    Private ReadOnly Property S As AppSettings
        Get
            Return AppHost.Settings
        End Get
    End Property

    Private ReadOnly Property Centre As PointF
        Get
            Return New PointF(Width / 2.0F, Height / 2.0F)
        End Get
    End Property

    ' The dial's outer radius, leaving a small DPI-scaled margin inside the
    ' control.
    Private ReadOnly Property R As Single
        Get
            ' A 340 by 340 control gives 170 - 4 = 166 at 96 DPI.
            Return Math.Min(Width, Height) / 2.0F - Dpi.Px(Me, 4)
        End Get
    End Property

    ' The track the handles run along, relative to the outer radius.
    Private ReadOnly Property TrackR As Single
        Get
            Return R * 0.865F
        End Get
    End Property

    ''' <summary>
    ''' Minute 0 maps to -π/2 and 360 to 0. Through PointAt's subtractions this puts midnight at the
    ''' bottom, 06:00 at the left, noon at the top and 18:00 at the right.
    ''' </summary>
    Private Shared Function AngleOf(minute As Double) As Double
        Return minute / DaylightSchedule.MinutesPerDay * 2.0 * Math.PI - Math.PI / 2.0
    End Function

    Private Function PointAt(minute As Double, radius As Single) As PointF
        Dim a = AngleOf(minute)
        Return New PointF(CSng(Centre.X - radius * Math.Cos(a)), CSng(Centre.Y - radius * Math.Sin(a)))
    End Function

    Private Function MinuteAt(pt As Point) As Double
        ' Inverse of PointAt. Atan2 returns -π to π, so the raw minute runs from -360 to 1080 and
        ' goes through Wrap; the point straight below the centre gives 0.
        Dim a = Math.Atan2(Centre.Y - pt.Y, CDbl(Centre.X - pt.X))
        Return DaylightSchedule.Wrap(DaylightSchedule.MinutesPerDay * (a + Math.PI / 2.0) / (2.0 * Math.PI))
    End Function

    Private Function DistanceFromCentre(pt As Point) As Double
        Return Math.Sqrt((pt.X - Centre.X) ^ 2 + (pt.Y - Centre.Y) ^ 2)
    End Function

    Private Enum Marker
        None
        Evening
        Bedtime
        Wake
    End Enum

    ' The handle colours: evening amber, bedtime deep blue, wake warm yellow.
    ' Fixed definitions - not Palette entries - so the dial does not change
    ' with the app theme.
    Private Shared ReadOnly EveningMark As Color = Color.FromArgb(240, 140, 40)
    Private Shared ReadOnly BedMark As Color = Color.FromArgb(52, 70, 140)
    Private Shared ReadOnly WakeMark As Color = Color.FromArgb(245, 196, 40)

    Private Function MinuteOf(h As Marker) As Integer
        Select Case h
            Case Marker.Evening : Return S.EveningStart
            Case Marker.Bedtime : Return S.Bedtime
            Case Marker.Wake : Return S.WakeTime
            Case Else : Return 0
        End Select
    End Function

    ' Handle radius, scaled to the display's DPI. Drawing and hit-testing
    ' share this value, so the hoverable circle matches what is drawn.
    Private ReadOnly Property HandleRadius As Single
        Get
            Return Dpi.Px(Me, 13)
        End Get
    End Property

    Private Function HitHandle(pt As Point) As Marker
        ' Bedtime is tested first, so where handles overlap bedtime is grabbed, and OnPaint draws
        ' it last, on top. The hit circle is 1.35 times the drawn radius: 17.55 pixels at 96 DPI.
        For Each m In {Marker.Bedtime, Marker.Evening, Marker.Wake}
            Dim p = PointAt(MinuteOf(m), TrackR)
            If (pt.X - p.X) ^ 2 + (pt.Y - p.Y) ^ 2 <= (HandleRadius * 1.35) ^ 2 Then Return m
        Next
        Return Marker.None
    End Function

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button = MouseButtons.Left Then
            _drag = HitHandle(e.Location)
            If _drag <> Marker.None Then
                ' Capture keeps move and up events arriving after the pointer leaves the control.
                Capture = True
                ' While dragging, the screen previews the handle's time: a
                ' press that lands on a handle previews that time straight away.
                AppHost.Sunscreen.SetPreview(PreviewKind.Time, MinuteOf(_drag))
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If _drag <> Marker.None Then
            Dim raw = MinuteAt(e.Location)
            Dim snapM As Integer = If((ModifierKeys And Keys.Control) = Keys.Control, 1, 5)
            ' Rounding can reach 1440, e.g. raw 1438.2 at a 5-minute snap, so the result is
            ' wrapped too. Math.Round rounds halves to even, so raw 12.5 snaps to 10.
            Dim m As Integer = DaylightSchedule.Wrap(CInt(Math.Round(raw / snapM) * snapM))
            If SetTime(_drag, m) Then RaiseEvent TimesChanged(Me, EventArgs.Empty)
            ' The preview shows the time SetTime kept, which need not be the pointer's minute.
            AppHost.Sunscreen.SetPreview(PreviewKind.Time, MinuteOf(_drag))
            ' The centre readout follows the dragged handle's time.
            _hoverMinute = MinuteOf(_drag)
            Invalidate()
            Return
        End If

        Dim hit = HitHandle(e.Location)
        Dim d = DistanceFromCentre(e.Location)
        ' Hovering the band (outside the centre readout, inside the dial's
        ' edge) reads the minute under the pointer; anywhere else clears it.
        Dim hoverMinute As Double = If(d > R * 0.42 AndAlso d <= R + 2, MinuteAt(e.Location), -1)
        ' Moves of under half a minute skip the repaint; a change to or from -1 always passes.
        If hit <> _hover OrElse Math.Abs(hoverMinute - _hoverMinute) > 0.5 Then
            _hover = hit
            _hoverMinute = hoverMinute
            Cursor = If(hit <> Marker.None, Cursors.Hand, Cursors.Default)
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        ' The settings were written live while dragging; the drop writes the
        ' file once.
        If _drag <> Marker.None Then
            ' _drag is cleared before Capture is released, because releasing it raises
            ' OnMouseCaptureChanged, which then sees no drag and does not end the preview or save
            ' again.
            _drag = Marker.None
            Capture = False
            ' Back to showing the live screen.
            AppHost.Sunscreen.EndPreview()
            AppHost.SaveSettings()
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        If _drag = Marker.None Then
            _hover = Marker.None
            _hoverMinute = -1
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseCaptureChanged(e As EventArgs)
        MyBase.OnMouseCaptureChanged(e)
        ' Capture lost any other way, such as to another window, still ends the drag and the
        ' preview, and saves.
        If Not Capture AndAlso _drag <> Marker.None Then
            _drag = Marker.None
            AppHost.Sunscreen.EndPreview()
            AppHost.SaveSettings()
        End If
    End Sub

    ''' <summary>
    ''' Put <paramref name="h"/> at <paramref name="minute"/> as the handle
    ''' moves, written to the settings straight away so the screen tracks the
    ''' dial. Returns whether any of the three times changed.
    ''' </summary>
    Private Function SetTime(h As Marker, minute As Integer) As Boolean
        ' The helpers work on these copies. A change is found by comparing them with the settings
        ' before they are written back, and only then is SettingsChanged raised.
        Dim evening = S.EveningStart, bed = S.Bedtime, wake = S.WakeTime
        Select Case h
            Case Marker.Bedtime : DaylightSchedule.MoveBedtime(evening, bed, wake, minute)
            Case Marker.Evening : DaylightSchedule.TrySetEvening(evening, bed, wake, minute)
            Case Marker.Wake : DaylightSchedule.TrySetWake(evening, bed, wake, minute)
        End Select
        Dim changed = evening <> S.EveningStart OrElse bed <> S.Bedtime OrElse wake <> S.WakeTime
        S.EveningStart = evening
        S.Bedtime = bed
        S.WakeTime = wake
        If changed Then AppHost.Sunscreen.SettingsChanged()
        Return changed
    End Function

    Public Sub ApplyTheme(p As Palette) Implements IThemed.ApplyTheme
        Invalidate()
    End Sub

    Public ReadOnly Property ThemeChildren As Boolean Implements IThemed.ThemeChildren
        Get
            Return False
        End Get
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim p = ThemeManager.Current, g = e.Graphics
        g.Clear(Draw.ParentBack(Me))
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        ' Below a 40-pixel radius only the background is drawn.
        If R < 40 Then Return
        Dim c = Centre
        Dim tint = S.ColoursFor(ScreenIndex)

        ' Disc - always the neutral surface colour; the time-of-day tint
        ' lives only in the band so the face does not alter with it.
        Using bg As New SolidBrush(p.SurfaceAlt), ring As New Pen(p.Border)
            g.FillEllipse(bg, c.X - R, c.Y - R, R * 2, R * 2)
            g.DrawEllipse(ring, c.X - R, c.Y - R, R * 2, R * 2)
        End Using

        ' The band holds each minute's colour; inside it runs a ring that is
        ' light where the tint is weak and dark where it is strong, so the
        ' strength reads at a glance. Each segment is sampled slightly after
        ' its start and drawn a little past its end so neighbours overlap.
        ' The band spans 0.60R to 0.80R and the strength ring 0.52R to 0.57R; the hand stops at
        ' 0.50R, inside the ring.
        Dim bandInner As Single = R * 0.60F, bandOuter As Single = R * 0.80F
        Dim ringInner As Single = R * 0.52F, ringOuter As Single = R * 0.57F
        ' 360 segments of 4 minutes. Segment 0 is sampled at minute 2 and drawn from 0 to 5.5, so
        ' it overlaps the next by 1.5; the last runs from 1436 to 1441.5, over the start of
        ' segment 0.
        For seg = 0 To 359
            Dim m0 As Double = seg * 4.0, m1 As Double = (seg + 1) * 4.0
            Dim ct = DaylightSchedule.TintAt(m0 + 2.0, S.EveningStart, S.Bedtime, S.WakeTime, S.MorningMinutes, tint)
            Using br As New SolidBrush(ct.Colour)
                FillSegment(g, br, bandInner, bandOuter, m0, m1 + 1.5)
            End Using
            Dim v As Integer = CInt(235 - 200 * Math.Min(1.0, ct.Strength / AppSettings.MaxStrength))
            Using br As New SolidBrush(Color.FromArgb(v, v, v))
                FillSegment(g, br, ringInner, ringOuter, m0, m1 + 1.5)
            End Using
        Next

        ' Faint circles along the band's inner and outer edges.
        Using cc As New Pen(Color.FromArgb(60, p.Ink))
            g.DrawEllipse(cc, c.X - bandOuter, c.Y - bandOuter, bandOuter * 2, bandOuter * 2)
            g.DrawEllipse(cc, c.X - bandInner, c.Y - bandInner, bandInner * 2, bandInner * 2)
        End Using

        ' A tick for each hour, a stronger one every 6h, plus hour labels
        ' every 3h.
        Using tick As New Pen(p.Muted, 1.0F), majTick As New Pen(p.Ink, 1.6F)
            For hr = 0 To 23
                Dim major = (hr Mod 6 = 0)
                ' Ticks run outward from 0.815R, to 0.90R at 00, 06, 12 and 18 and to 0.86R
                ' elsewhere.
                Dim p0 = PointAt(hr * 60, R * 0.815F), p1 = PointAt(hr * 60, R * (If(major, 0.90F, 0.86F)))
                g.DrawLine(If(major, majTick, tick), p0, p1)
            Next
        End Using
        ' Hour labels sit beyond the band's outer face, in the dial's margin.
        Using lf As New Font("Segoe UI Semibold", 8.5F)
            For Each hr In {0, 3, 6, 9, 12, 15, 18, 21}
                Dim p0 = PointAt(hr * 60, R * 0.955F)
                Dim label = String.Format("{0:00}", hr)
                Dim sz = TextRenderer.MeasureText(label, lf)
                TextRenderer.DrawText(g, label, lf, New Point(CInt(p0.X - sz.Width / 2), CInt(p0.Y - sz.Height / 2)), p.Muted)
            Next
        End Using

        ' The shown minute (the clock, or the try-out time while it is previewed): a hand from the
        ' centre with a dot at each end.
        Dim shownMinute As Double = AppHost.Sunscreen.ShownMinute
        Using handPen As New Pen(p.Ink, CSng(Dpi.Px(Me, 2))) With {
            .EndCap = LineCap.Round, .StartCap = LineCap.Round}
            g.DrawLine(handPen, c, PointAt(shownMinute, R * 0.5F))
        End Using
        Dim handTip As PointF = PointAt(shownMinute, R * 0.5F)
        Dim dotRadius As Integer = Dpi.Px(Me, 4)
        Using dot As New SolidBrush(p.Ink)
            g.FillEllipse(dot, handTip.X - dotRadius, handTip.Y - dotRadius, dotRadius * 2, dotRadius * 2)
            g.FillEllipse(dot, c.X - dotRadius, c.Y - dotRadius, dotRadius * 2, dotRadius * 2)
        End Using

        ' The handles, drawn over the band and the hand.
        DrawMarker(g, Marker.Wake, WakeMark, Glyphs.Brightness)
        DrawMarker(g, Marker.Evening, EveningMark, Glyphs.Brightness)
        DrawMarker(g, Marker.Bedtime, BedMark, Glyphs.Moon)

        ' The centre shows the hovered (or dragged) minute, or else the
        ' current one: a headline, the time, and the tint's colour and
        ' percentage.
        Dim focus = If(_hoverMinute >= 0, _hoverMinute, shownMinute)
        Dim current = DaylightSchedule.TintAt(focus, S.EveningStart, S.Bedtime, S.WakeTime, S.MorningMinutes, tint)
        Dim phase = DaylightSchedule.PhaseAt(focus, S.EveningStart, S.Bedtime, S.WakeTime, S.MorningMinutes).Phase
        ' The headline names the dragged handle, the hovered or tried-out
        ' minute's phase, or "now".
        Dim headline As String
        If _drag <> Marker.None Then
            headline = Loc.T(MarkerKey(_drag))
        ElseIf _hoverMinute >= 0 OrElse AppHost.Sunscreen.Preview = PreviewKind.Time Then
            headline = SunscreenController.PhaseName(phase)
        Else
            headline = Loc.T("dial.now")
        End If
        Dim box = New Rectangle(CInt(c.X - R * 0.45F), CInt(c.Y - R * 0.36F), CInt(R * 0.9F), CInt(R * 0.72F))
        Using timeFont As New Font("Segoe UI Light", 22), smallFont As New Font("Segoe UI", 8.75F)
            ' The time is centred on the dial; the headline sits above it in a
            ' small, muted face, and the colour swatch and percent share one
            ' line below it.
            Dim timeText As String = DaylightSchedule.FormatTime(CInt(Math.Floor(focus)))
            Dim bigH As Integer = TextRenderer.MeasureText(timeText, timeFont).Height
            ' The headline's 18-unit box ends where the time's box begins, and its text is
            ' bottom-aligned against it.
            TextRenderer.DrawText(g, headline, smallFont, New Rectangle(box.X, CInt(c.Y - bigH / 2 - Dpi.Px(Me, 18)), box.Width, Dpi.Px(Me, 18)),
                                  p.Muted, TextFormatFlags.HorizontalCenter Or TextFormatFlags.Bottom Or TextFormatFlags.EndEllipsis)
            TextRenderer.DrawText(g, timeText, timeFont, New Rectangle(box.X, CInt(c.Y - bigH / 2), box.Width, bigH), p.Ink, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
            Dim swatchSize As Integer = Dpi.Px(Me, 12)
            Dim pct = $"{current.Percent} %"
            Dim pctW As Integer = TextRenderer.MeasureText(pct, smallFont).Width
            ' Swatch, 6-unit gap and percent are centred as one line: at 96 DPI with a 30-pixel
            ' percent, 12 + 6 + 30 = 48, so it starts 24 pixels left of centre.
            Dim lineW = swatchSize + Dpi.Px(Me, 6) + pctW
            Dim lineX As Integer = CInt(c.X - lineW / 2)
            Dim lineY As Integer = CInt(c.Y + bigH / 2 + Dpi.Px(Me, 4))
            Using sw As New SolidBrush(current.Colour), swRim As New Pen(Draw.Mix(current.Colour, Color.Black, 0.3))
                g.FillEllipse(sw, lineX, lineY + 2, swatchSize, swatchSize)
                g.DrawEllipse(swRim, lineX, lineY + 2, swatchSize, swatchSize)
            End Using
            TextRenderer.DrawText(g, pct, smallFont, New Point(lineX + swatchSize + Dpi.Px(Me, 6), lineY), p.Ink)
        End Using
    End Sub

    Private Shared Function MarkerKey(h As Marker) As String
        Select Case h
            Case Marker.Evening : Return "times.evening"
            Case Marker.Bedtime : Return "times.bedtime"
            Case Else : Return "times.wake"
        End Select
    End Function

    Private Sub DrawMarker(g As Graphics, h As Marker, colour As Color, glyph As String)
        Dim p = PointAt(MinuteOf(h), TrackR)
        ' The hovered or dragged handle is drawn slightly larger.
        Dim radius As Single = HandleRadius * If(h = _hover OrElse h = _drag, 1.15F, 1.0F)
        Using fill As New SolidBrush(colour), rim As New Pen(Color.White, CSng(Dpi.Px(Me, 2)))
            g.FillEllipse(fill, p.X - radius, p.Y - radius, radius * 2, radius * 2)
            g.DrawEllipse(rim, p.X - radius, p.Y - radius, radius * 2, radius * 2)
        End Using
        ' The glyph is drawn in a colour that reads against the handle's own
        ' colour, whatever the app theme.
        If Fonts.Icon IsNot Nothing Then
            Dim glyphBox As New Rectangle(CInt(p.X - radius), CInt(p.Y - radius), CInt(radius * 2), CInt(radius * 2))
            TextRenderer.DrawText(g, glyph, Fonts.Icon, glyphBox, ColourMath.TextOn(colour),
                                  TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or
                                  TextFormatFlags.NoPadding)
        End If
    End Sub

    ' An annular segment, with each edge sampled at a few points along the
    ' arc.
    Private Sub FillSegment(g As Graphics, b As Brush, r1 As Single, r2 As Single, m0 As Double, m1 As Double)
        Using p As New GraphicsPath
            ' Each edge is three chords. A 5.5-minute segment spans 1.375 degrees, so each chord
            ' covers about 0.46 degrees.
            Dim n As Integer = 3
            For k = 0 To n
                p.AddLine(PointAt(m0 + (m1 - m0) * k / n, r2), PointAt(m0 + (m1 - m0) * Math.Min(n, k + 1) / n, r2))
            Next
            For k = n To 0 Step -1
                p.AddLine(PointAt(m0 + (m1 - m0) * k / n, r1), PointAt(m0 + (m1 - m0) * Math.Max(0, k - 1) / n, r1))
            Next
            p.CloseFigure()
            g.FillPath(b, p)
        End Using
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Disposing the timer stops its ticks from invalidating a disposed control.
        If disposing Then _clock.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
