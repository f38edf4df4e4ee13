' Focusable, owner-drawn tile showing a round glyph badge, a title and a wrapped description, with
' an accent colour that falls back to the palette's primary. Create passes the title key to
' Loc.Bind and registers a Loc.OnChange callback that refreshes Description from its key. Mouse,
' focus and enabled overrides only set flags and repaint; OnPaint derives fill, border and glyph
' colours from those flags each time. Enter and Space raise a click from the keyboard, and
' pressing the mouse also moves focus to the tile.
Imports System.Drawing.Drawing2D

Public Class TileButton
    Inherits Control
    Implements IThemed

    Private _hover, _pressed As Boolean
    Private _description As String = ""
    Public Property Glyph As String = Glyphs.Eye
    ''' <summary>
    ''' Color.Empty means no accent of its own; OnPaint then uses the palette's Primary.
    ''' </summary>
    Public Property AccentColor As Color = Color.Empty

    Public Sub New()
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint _
                 Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.Selectable, True)
        Cursor = Cursors.Hand
        Size = New Size(230, 104)
        Margin = New Padding(0, 0, 14, 14)
        TabStop = True
    End Sub

    Public Property Description As String
        Get
            Return _description
        End Get
        Set(value As String)
            ' Nothing is stored as an empty string, so OnPaint always has a string to draw.
            _description = If(value, "")
            Invalidate()
        End Set
    End Property

    Public Shared Function Create(titleKey As String, descriptionKey As String, glyph As String) As TileButton
        Dim t = New TileButton() With {.Glyph = glyph}
        Loc.Bind(t, titleKey)
        ' The lambda captures this tile and its description key, so each tile refreshes only its
        ' own description.
        Loc.OnChange(t, Sub() t.Description = Loc.T(descriptionKey))
        Return t
    End Function

    Public Sub ApplyTheme(p As Palette) Implements IThemed.ApplyTheme
        Invalidate()
    End Sub

    Public ReadOnly Property ThemeChildren As Boolean Implements IThemed.ThemeChildren
        Get
            Return False
        End Get
    End Property

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        _hover = True : Invalidate() : MyBase.OnMouseEnter(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        _hover = False : _pressed = False : Invalidate() : MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        ' Focus is taken on mouse down so the focus edge appears and later keys reach OnKeyDown.
        _pressed = True : Focus() : Invalidate() : MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        _pressed = False : Invalidate() : MyBase.OnMouseUp(e)
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        Invalidate() : MyBase.OnEnabledChanged(e)
    End Sub

    Protected Overrides Sub OnGotFocus(e As EventArgs)
        Invalidate() : MyBase.OnGotFocus(e)
    End Sub

    Protected Overrides Sub OnLostFocus(e As EventArgs)
        Invalidate() : MyBase.OnLostFocus(e)
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' Calling OnClick raises Click just as a mouse click does, so handlers need not care which
        ' input was used.
        If e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Space Then OnClick(EventArgs.Empty)
        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim p = ThemeManager.Current
        Dim g = e.Graphics
        g.Clear(Draw.ParentBack(Me))
        g.SmoothingMode = SmoothingMode.AntiAlias

        Dim accent = If(AccentColor.IsEmpty, p.Primary, AccentColor)
        ' Pressed beats hover; the hover fill is the surface mixed slightly toward the accent.
        Dim fill = If(_pressed, p.PrimarySoft, If(_hover, Draw.Mix(p.Surface, accent, 0.06), p.Surface))
        ' Hover and focus share the accent edge, drawn at width 1.6 instead of 1.0.
        Dim edge = If(_hover OrElse Focused, accent, p.Border)

        Using path = Draw.RoundedRect(New RectangleF(0.5F, 0.5F, Width - 1.5F, Height - 1.5F), Dpi.Px(Me, 10))
            Using b As New SolidBrush(fill)
                g.FillPath(b, path)
            End Using
            Using pen As New Pen(edge, If(_hover OrElse Focused, 1.6F, 1.0F))
                g.DrawPath(pen, path)
            End Using
        End Using

        ' With Dpi.Px returning its input, the badge sits at 16,16 and is 40 wide, so text starts
        ' at x = 16 + 40 + 12 = 68.
        Dim pad = Dpi.Px(Me, 16)
        Dim iconSize = Dpi.Px(Me, 40)
        Dim iconRect = New Rectangle(pad, pad, iconSize, iconSize)
        Using ib As New SolidBrush(If(Enabled, Draw.Mix(p.Surface, accent, 0.16), p.SurfaceAlt))
            g.FillEllipse(ib, iconRect)
        End Using
        If Fonts.IconLarge IsNot Nothing Then
            TextRenderer.DrawText(g, Glyph, Fonts.IconLarge, iconRect, If(Enabled, accent, p.Disabled),
                                  TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
        End If

        Dim textX = pad + iconSize + Dpi.Px(Me, 12)
        ' The title runs to half a padding from the right edge: a 230-wide tile gives 230 - 68 - 8
        ' = 154 pixels at unit scale.
        Dim titleRect = New Rectangle(textX, pad, Width - textX - pad \ 2, Dpi.Px(Me, 22))
        TextRenderer.DrawText(g, Text, Fonts.Section, titleRect, If(Enabled, p.Ink, p.Disabled),
                              TextFormatFlags.Left Or TextFormatFlags.Top Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPadding)
        ' The description sits 4 below the title and fills down toward the bottom edge; WordBreak
        ' wraps it and EndEllipsis trims what does not fit.
        Dim descRect = New Rectangle(textX, titleRect.Bottom + Dpi.Px(Me, 4), Width - textX - pad \ 2,
                                     Height - titleRect.Bottom - pad \ 2)
        ' The description keeps the muted colour even when disabled, unlike the title and glyph.
        TextRenderer.DrawText(g, _description, Fonts.Small, descRect, p.Muted,
                              TextFormatFlags.Left Or TextFormatFlags.Top Or TextFormatFlags.WordBreak _
                              Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPadding)
    End Sub

End Class
