''' <summary>Compact status pill: soft badge, coloured dot, optional swatch.</summary>
Public Class StatusChip : Inherits Control : Implements IThemed

    Private _state As ChipState = ChipState.Neutral
    ''' <summary>
    ''' Color.Empty means there is no swatch, and both the sizing and the painting depend on
    ''' IsEmpty.
    ''' </summary>
    Private _swatch As Color = Color.Empty
    Private _hover As Boolean

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.SupportsTransparentBackColor, True)
        Font = Fonts.SmallStrong : AutoSize = True : Cursor = Cursors.Hand
        Margin = New Padding(0, 0, 8, 0)
    End Sub

    Public Overrides Function GetPreferredSize(proposedSize As Size) As Size
        ' The width is the text width plus 36 scaled units for the dot and padding, or 58 with a
        ' swatch, and the height is 30. For example, 60-pixel text at scale 1 gives a width of 96,
        ' or 118 with a swatch.
        Return New Size(TextRenderer.MeasureText(Text, Font).Width + Dpi.Px(Me, If(_swatch.IsEmpty, 36, 58)), Dpi.Px(Me, 30))
    End Function

    Public Property State As ChipState
        Get
            Return _state
        End Get
        Set(value As ChipState)
            _state = value : Invalidate()
        End Set
    End Property

    Public Property Swatch As Color
        Get
            Return _swatch
        End Get
        Set(value As Color)
            ' Only a change between empty and non-empty affects the width, so swapping one swatch
            ' colour for another only repaints.
            Dim needsResize = _swatch.IsEmpty <> value.IsEmpty
            _swatch = value
            If needsResize AndAlso AutoSize Then Size = GetPreferredSize(Size.Empty)
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        If AutoSize Then Size = GetPreferredSize(Size.Empty)
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        _hover = True : Invalidate() : MyBase.OnMouseEnter(e)
    End Sub
    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        _hover = False : Invalidate() : MyBase.OnMouseLeave(e)
    End Sub

    Public Sub ApplyTheme(p As Palette) Implements IThemed.ApplyTheme
        ' All colours are read from ThemeManager.Current at paint time, so a theme change only
        ' needs a repaint.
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
        g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
        Dim ink As Color, soft As Color
        ' Neutral and any other state use muted ink on the alternate surface.
        Select Case _state
            Case ChipState.Good : ink = p.Success : soft = p.SuccessSoft
            Case ChipState.Warning : ink = p.Warning : soft = p.WarningSoft
            Case ChipState.Bad : ink = p.Danger : soft = p.DangerSoft
            Case ChipState.Busy : ink = p.Primary : soft = p.PrimarySoft
            Case Else : ink = p.Muted : soft = p.SurfaceAlt
        End Select
        If _hover Then soft = Draw.Mix(soft, p.Ink, 0.07)
        ' The radius is half the height, so both ends are fully round, and the half-pixel inset
        ' keeps the anti-aliased edge inside the control.
        Using path = Draw.RoundedRect(New RectangleF(0.5F, 0.5F, Width - 1.5F, Height - 1.5F), (Height - 1) / 2.0F)
            Using b As New SolidBrush(soft) : g.FillPath(b, path) : End Using
        End Using
        Dim d = Dpi.Px(Me, 8)
        Using b As New SolidBrush(ink) : g.FillEllipse(b, Dpi.Px(Me, 12), (Height - d) \ 2, d, d) : End Using
        ' The text starts 26 units in, past the dot at 12, and leaves 30 units on the right for a
        ' swatch, or 4 units without one.
        Dim swatchSpace = If(_swatch.IsEmpty, 4, Dpi.Px(Me, 30))
        TextRenderer.DrawText(g, Text, Font, New Rectangle(Dpi.Px(Me, 26), 0, Width - Dpi.Px(Me, 26) - swatchSpace, Height), p.Ink, TextFormatFlags.VerticalCenter)
        If Not _swatch.IsEmpty Then
            Dim s = Dpi.Px(Me, 16)
            ' The 16-unit swatch circle sits 9 units in from the right edge and is centred
            ' vertically.
            Dim r As New Rectangle(Width - s - Dpi.Px(Me, 9), (Height - s) \ 2, s, s)
            Using b As New SolidBrush(_swatch), edge As New Pen(Draw.Mix(_swatch, Color.Black, 0.3))
                g.FillEllipse(b, r) : g.DrawEllipse(edge, r)
            End Using
        End If
    End Sub
End Class
