' Draws a left-docked navigation rail of clickable entries that can collapse to an icon-only
' strip, with a brand mark at the top and a collapse toggle at the bottom. Callers register
' entries with AddItem and then change their visibility, enabled state, selection or badge. Each
' of those setters invalidates, and OnPaint recomputes every entry's Bounds through LayoutItems
' before drawing. The mouse handlers hit-test against those painted Bounds, so hover and click
' follow the last paint. A click on an enabled entry raises ItemClicked with its Id but does not
' change SelectedId, so the host must set it.
Option Strict On

Public Class NavRail
    Inherits Control
    Implements IThemed

    ''' <summary>
    ''' One rail entry. Key is passed to Loc.T at paint time, so labels follow the current language.
    ''' Bounds is written by LayoutItems and read by HitTest. Setting Badge directly does not
    ''' repaint; the next invalidation shows it.
    ''' </summary>
    Public NotInheritable Class NavItem
        Public Property Id As String
        Public Property Key As String      ' Loc key
        Public Property Glyph As String
        Public Property AtBottom As Boolean
        Public Property Visible As Boolean = True
        Public Property Enabled As Boolean = True
        Public Property Badge As String = ""
        Friend Bounds As Rectangle
    End Class

    ''' <summary>
    ''' List order is the order top entries stack downward and the order HitTest and Item search.
    ''' </summary>
    Private ReadOnly _items As New List(Of NavItem)
    ''' <summary>
    ''' Compared by Id in OnPaint, so only an entry whose Id equals this string is highlighted;
    ''' nothing is validated.
    ''' </summary>
    Private _selectedId As String = ""
    ''' <summary>
    ''' Hover tint is drawn only when this entry is enabled; it is cleared when the pointer leaves
    ''' the control.
    ''' </summary>
    Private _hover As NavItem
    Private _collapsed As Boolean
    Private _logo As Image

    Public Event ItemClicked(sender As Object, id As String)
    Public Event CollapsedChanged As EventHandler

    ''' <summary>
    ''' Logical pixels; the Collapsed setter scales them through Dpi.Px.
    ''' </summary>
    Public Const ExpandedWidth As Integer = 216
    Public Const CollapsedWidth As Integer = 60

    Public Sub New()
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.UserPaint Or
                 ControlStyles.AllPaintingInWmPaint, True)
        Dock = DockStyle.Left
        Width = ExpandedWidth
        Font = Fonts.Strong
        ' Repaints on a language change so Loc.T re-reads every label.
        Loc.OnChange(Me, Sub() Invalidate())
        ThemeManager.SetRole(Me, SurfaceRole.Nav)
    End Sub

    Public Property Logo As Image
        Get
            Return _logo
        End Get
        Set(value As Image)
            _logo = value
            Invalidate()
        End Set
    End Property

    Public Function AddItem(id As String, key As String, glyph As String,
                            Optional atBottom As Boolean = False) As NavItem
        ' Duplicate ids are not rejected; Item, SetVisible and SetEnabled then act only on the
        ' first one added.
        Dim i As New NavItem With {.Id = id, .Key = key, .Glyph = glyph, .AtBottom = atBottom}
        _items.Add(i)
        Invalidate()
        Return i
    End Function

    ''' <summary>
    ''' Returns Nothing when no entry has this id.
    ''' </summary>
    Public Function Item(id As String) As NavItem
        Return _items.FirstOrDefault(Function(i) i.Id = id)
    End Function

    ''' <summary>
    ''' Unknown ids are ignored without error, as in SetEnabled.
    ''' </summary>
    Public Sub SetVisible(id As String, visible As Boolean)
        Dim i = Item(id)
        If i IsNot Nothing Then
            i.Visible = visible
            Invalidate()
        End If
    End Sub

    Public Sub SetEnabled(id As String, [enabled] As Boolean)
        Dim i = Item(id)
        If i IsNot Nothing Then
            i.Enabled = [enabled]
            Invalidate()
        End If
    End Sub

    Public Property SelectedId As String
        Get
            Return _selectedId
        End Get
        Set(value As String)
            _selectedId = value
            Invalidate()
        End Set
    End Property

    Public Property Collapsed As Boolean
        Get
            Return _collapsed
        End Get
        Set(value As Boolean)
            ' The early return avoids a redundant resize and a duplicate CollapsedChanged when the
            ' value is unchanged.
            If _collapsed = value Then Return
            _collapsed = value
            Width = Dpi.Px(Me, If(value, CollapsedWidth, ExpandedWidth))
            Invalidate()
            RaiseEvent CollapsedChanged(Me, EventArgs.Empty)
        End Set
    End Property

    Public Sub ApplyTheme(p As Palette) Implements IThemed.ApplyTheme
        BackColor = p.NavBack
        Invalidate()
    End Sub

    Public ReadOnly Property ThemeChildren As Boolean Implements IThemed.ThemeChildren
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property ItemHeight As Integer
        Get
            Return Dpi.Px(Me, 44)
        End Get
    End Property

    Private ReadOnly Property TopArea As Integer
        Get
            Return Dpi.Px(Me, 72)
        End Get
    End Property

    ''' <summary>
    ''' Anchored to the bottom-left corner, so it moves with Height. With Height 600 and unscaled
    ''' pixels it is (10, 556, 40, 36).
    ''' </summary>
    Private ReadOnly Property ToggleRect As Rectangle
        Get
            Return New Rectangle(Dpi.Px(Me, 10),
                                 Height - Dpi.Px(Me, 44),
                                 Dpi.Px(Me, 40), Dpi.Px(Me, 36))
        End Get
    End Property

    ''' <summary>
    ''' Top entries stack downward from TopArea in steps of ItemHeight plus 2. Bottom entries stack
    ''' upward from 52 px above the bottom edge. Example, unscaled, Height 600 and two bottom
    ''' entries: by = 600 - 52 - 2*46 = 456, giving rows at 456 and 502. The last row ends at 546,
    ''' above the toggle at 556. Hidden entries keep stale Bounds, which HitTest and OnPaint skip by
    ''' checking Visible.
    ''' </summary>
    Private Sub LayoutItems()
        Dim x = Dpi.Px(Me, 8)
        Dim y = TopArea
        For Each i In _items.Where(Function(z) z.Visible AndAlso Not z.AtBottom)
            i.Bounds = New Rectangle(x, y, Width - x * 2, ItemHeight)
            y += ItemHeight + Dpi.Px(Me, 2)
        Next
        Dim bottoms = _items.Where(Function(z) z.Visible AndAlso z.AtBottom).ToList()
        Dim by = Height - Dpi.Px(Me, 52) - bottoms.Count * (ItemHeight + Dpi.Px(Me, 2))
        For Each i In bottoms
            i.Bounds = New Rectangle(x, by, Width - x * 2, ItemHeight)
            by += ItemHeight + Dpi.Px(Me, 2)
        Next
    End Sub

    Private Function HitTest(pt As Point) As NavItem
        ' Returns the first visible entry in list order whose Bounds contain the point. When a
        ' short rail makes top and bottom rows overlap, the earlier-added entry wins.
        Return _items.FirstOrDefault(Function(i) i.Visible AndAlso i.Bounds.Contains(pt))
    End Function

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        Dim h = HitTest(e.Location)
        If h IsNot _hover Then
            _hover = h
            Invalidate()
        End If
        ' AndAlso binds tighter than OrElse, so the hand cursor shows over an enabled entry or
        ' over the toggle.
        Cursor = If(h IsNot Nothing AndAlso h.Enabled OrElse ToggleRect.Contains(e.Location),
                    Cursors.Hand, Cursors.Default)
        MyBase.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        _hover = Nothing
        Invalidate()
        MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        ' The toggle is tested first, so a click there never reaches an entry, and it returns
        ' before MyBase.OnMouseClick.
        If ToggleRect.Contains(e.Location) Then
            Collapsed = Not Collapsed
            Return
        End If
        Dim i = HitTest(e.Location)
        If i IsNot Nothing AndAlso i.Enabled Then RaiseEvent ItemClicked(Me, i.Id)
        MyBase.OnMouseClick(e)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim p = ThemeManager.Current
        Dim g = e.Graphics
        g.Clear(p.NavBack)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        ' Layout runs on every paint so Bounds track size changes, since ResizeRedraw repaints on
        ' resize.
        LayoutItems()

        ' logo mark + title
        Dim mr = Dpi.Px(Me, 14)
        ' The mark is centred 30 logical px from the left and halfway down the top area.
        Dim cx = Dpi.Px(Me, 30)
        Dim cy = TopArea \ 2
        DrawSunMark(g, New PointF(cx, cy), mr, p.NavFore)
        If Not _collapsed Then
            Using f = New Font("Segoe UI Semibold", 13)
                TextRenderer.DrawText(g, "PC Sunscreen", f,
                                      New Rectangle(cx + mr + Dpi.Px(Me, 10), 0,
                                                    Width - cx - mr, TopArea),
                                      p.NavFore, TextFormatFlags.VerticalCenter Or TextFormatFlags.Left Or TextFormatFlags.EndEllipsis)
            End Using
        End If

        For Each i In _items.Where(Function(z) z.Visible)
            Dim sel = i.Id = _selectedId
            Dim r = i.Bounds
            ' A selected entry is always filled. The hover tint, NavFore at alpha 28, applies only
            ' to enabled entries.
            If sel OrElse (i Is _hover AndAlso i.Enabled) Then
                Using path = Draw.RoundedRect(r, Dpi.Px(Me, 8))
                    Using b = New SolidBrush(If(sel, p.NavSelected, Color.FromArgb(28, p.NavFore)))
                        g.FillPath(b, path)
                    End Using
                End Using
            End If
            ' Accent bar 3 px wide, inset 10 px from the row's top and bottom.
            If sel Then
                Using b = New SolidBrush(p.NavFore)
                    g.FillRectangle(b, r.X, r.Y + Dpi.Px(Me, 10), Dpi.Px(Me, 3), r.Height - Dpi.Px(Me, 20))
                End Using
            End If
            ' Disabled entries get a translucent muted colour. The draws below use NavFore
            ' whenever the entry is selected, so selection overrides the disabled look.
            Dim fore = If(Not i.Enabled, Color.FromArgb(110, p.NavMuted),
                           If(sel, p.NavFore, p.NavMuted))
            Dim iconRect = New Rectangle(r.X + Dpi.Px(Me, 6), r.Y, Dpi.Px(Me, 32), r.Height)
            ' Without an icon font the glyph is skipped but the label is still drawn.
            If Fonts.Icon IsNot Nothing Then
                TextRenderer.DrawText(g, i.Glyph, Fonts.Icon, iconRect,
                                      If(sel, p.NavFore, fore),
                                      TextFormatFlags.VerticalCenter Or TextFormatFlags.HorizontalCenter Or TextFormatFlags.NoPadding)
            End If
            ' When collapsed, only the glyph shows; the label and badge are omitted.
            If Not _collapsed Then
                TextRenderer.DrawText(g, Loc.T(i.Key), Font,
                                      New Rectangle(iconRect.Right + Dpi.Px(Me, 8), r.Y,
                                                    r.Right - iconRect.Right - 12, r.Height),
                                      If(sel, p.NavFore, fore),
                                      TextFormatFlags.VerticalCenter Or TextFormatFlags.Left Or TextFormatFlags.EndEllipsis)
                If i.Badge <> "" Then
                    ' The pill is sized to the text. For a text width of 20, x = r.Right - 34 and
                    ' the width is 28, so it ends 6 px inside the row. Its 20 px height is
                    ' centred, giving a 12 px top offset in a 44 px row.
                    Dim sz = TextRenderer.MeasureText(i.Badge, Fonts.SmallStrong)
                    Dim badgeRect = New Rectangle(r.Right - sz.Width - Dpi.Px(Me, 14),
                                           r.Y + (r.Height - Dpi.Px(Me, 20)) \ 2,
                                           sz.Width + 8, Dpi.Px(Me, 20))
                    ' A radius of half the height rounds the ends into a pill.
                    Using path = Draw.RoundedRect(badgeRect, badgeRect.Height / 2.0F)
                        Using b = New SolidBrush(Color.FromArgb(50, p.NavFore))
                            g.FillPath(b, path)
                        End Using
                    End Using
                    TextRenderer.DrawText(g, i.Badge, Fonts.SmallStrong, badgeRect, p.NavFore,
                                          TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
                End If
            End If
        Next

        If Fonts.Icon IsNot Nothing Then
            ' Shows the forward glyph while collapsed and the back glyph while expanded, hinting
            ' at the direction a click will toggle.
            TextRenderer.DrawText(g, If(_collapsed, Glyphs.Forward, Glyphs.Back), Fonts.Icon, ToggleRect, p.NavMuted,
                                  TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        End If
    End Sub

    ' ---- shared logo marks -------

    Public Shared Sub DrawSunMark(g As Graphics, centre As PointF, r As Single, colour As Color)
        ' Shared, so any Graphics can draw the mark. The stroke scales as r/7 with a floor of 1.5,
        ' so r = 14 gives 2.0.
        Dim w = Math.Max(1.5F, r / 7)
        ' Horizon arc + spokes + two horizon lines
        Dim horizon = centre.Y + r * 0.35F
        ' The half-disc sits on a horizon 0.35r below centre. GDI+ sweeps angles clockwise from +x
        ' with y pointing down, so 180 to 360 degrees is the upper half. For r = 14, the horizon
        ' is centre + 4.9 and the radius is 8.68.
        Dim sunRadius = r * 0.62F
        Using pen = New Pen(colour, w) With {.StartCap = Drawing2D.LineCap.Round, .EndCap = Drawing2D.LineCap.Round}
            Using b = New SolidBrush(Color.FromArgb(235, 255, 176, 64))
                Dim box = New RectangleF(centre.X - sunRadius, horizon - sunRadius, sunRadius * 2, sunRadius * 2)
                g.FillPie(b, box.X, box.Y, box.Width, box.Height, 180, 180)
                g.DrawArc(pen, box, 180, 180)
                ' spokes
                For Each deg In {180.0, 225.0, 270.0, 315.0, 360.0}
                    Dim rad = deg * Math.PI / 180
                    Dim r1 = sunRadius + r * 0.2F
                    Dim r2 = sunRadius + r * 0.48F
                    g.DrawLine(pen, CSng(centre.X + Math.Cos(rad) * r1),
                                    CSng(horizon + Math.Sin(rad) * r1),
                                    CSng(centre.X + Math.Cos(rad) * r2),
                                    CSng(horizon + Math.Sin(rad) * r2))
                Next
                ' the two horizon lines
                g.DrawLine(pen, centre.X - r * 1.25F, horizon, centre.X + r * 1.25F, horizon)
                ' The second, shorter line sits 0.45r below the horizon.
                g.DrawLine(pen, centre.X - r * 0.7F, horizon + r * 0.45F, centre.X + r * 0.7F, horizon + r * 0.45F)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Two cubic Beziers mirror each other across the centre line, forming a closed almond 2.6r
    ''' wide. A filled disc of radius 0.42r marks the centre.
    ''' </summary>
    Public Shared Sub DrawEyeMark(g As Graphics, centre As PointF, r As Single, colour As Color)
        Using pen = New Pen(colour, Math.Max(1.5F, r / 6))
            Using b = New SolidBrush(colour)
                Using path = New Drawing2D.GraphicsPath()
                    path.AddBezier(centre.X - r * 1.3F, centre.Y, centre.X - r * 0.5F, centre.Y - r * 1.05F,
                                   centre.X + r * 0.5F, centre.Y - r * 1.05F, centre.X + r * 1.3F, centre.Y)
                    path.AddBezier(centre.X + r * 1.3F, centre.Y, centre.X + r * 0.5F, centre.Y + r * 1.05F,
                                   centre.X - r * 0.5F, centre.Y + r * 1.05F, centre.X - r * 1.3F, centre.Y)
                    g.DrawPath(pen, path)
                End Using
                g.FillEllipse(b, centre.X - r * 0.42F, centre.Y - r * 0.42F, r * 0.84F, r * 0.84F)
            End Using
        End Using
    End Sub

End Class
