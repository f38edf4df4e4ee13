''' <summary>A preview card: the chosen background colour carrying a line of sample
''' text in the chosen foreground, optionally overlaid with a translucent tint.</summary>
Public Class ColourPreview
    Inherits Control
    Implements IThemed

    Private _back As Color = Color.White
    Private _fore As Color = Color.Black
    ''' <summary>
    ''' Color.Empty means "no tint": OnPaint skips the overlay, and ShowColours resets to it.
    ''' </summary>
    Private _tint As Color = Color.Empty
    ''' <summary>
    ''' A tint strength in percent, turned into alpha as 2.55 × percent. For example, 40 gives alpha
    ''' 102. It is read only while a tint is set.
    ''' </summary>
    Private _tintPercent As Integer

    Public Sub New()
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer, True)
        Height = 96
        Margin = New Padding(0, 4, 0, 8)
        ' The sample text comes from Loc.T, so a language change needs a repaint.
        Loc.OnChange(Me, Sub() Invalidate())
    End Sub

    ''' <summary>Shows the given colours without any tint.</summary>
    Public Sub ShowColours(back As Color, fore As Color)
        ' Clearing the tint here stops an earlier ShowOverlay from lingering over plain colours.
        _back = back : _fore = fore : _tint = Color.Empty : Invalidate()
    End Sub

    ''' <summary>Shows white carrying black text under a tint of the given strength
    ''' (in percent).</summary>
    Public Sub ShowOverlay(tint As Color, percent As Integer)
        _back = Color.White : _fore = Color.Black : _tint = tint : _tintPercent = percent
        Invalidate()
    End Sub

    Public Sub ApplyTheme(p As Palette) Implements IThemed.ApplyTheme
        ' OnPaint reads ThemeManager.Current each time, so a repaint is enough to follow the
        ' theme.
        Invalidate()
    End Sub

    Public ReadOnly Property ThemeChildren As Boolean Implements IThemed.ThemeChildren
        Get
            Return False
        End Get
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim t = ThemeManager.Current, g = e.Graphics
        ' Filling with the parent's background makes the corners outside the rounded card blend
        ' in.
        g.Clear(Draw.ParentBack(Me))
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' The half-pixel inset keeps the antialiased one-pixel border inside the control.
        Using path = Draw.RoundedRect(New RectangleF(0.5F, 0.5F, Width - 1.5F, Height - 1.5F), Dpi.Px(Me, 8))
            Using b As New SolidBrush(_back)
                g.FillPath(b, path)
            End Using
            Dim pad = Dpi.Px(Me, 14)
            Using f As New Font("Segoe UI", 11)
                TextRenderer.DrawText(g, Loc.T("preview.sample"), f,
                                      New Rectangle(pad, pad - 4, Width - pad * 2, Height - pad * 2 + 4), _fore,
                                      TextFormatFlags.WordBreak Or TextFormatFlags.EndEllipsis)
            End Using
            ' The tint is painted after the text, so it covers both the background and the sample
            ' text.
            If Not _tint.IsEmpty Then
                Using ov As New SolidBrush(Color.FromArgb(CInt(2.55 * _tintPercent), _tint))
                    g.FillPath(ov, path)
                End Using
            End If
            ' The border is drawn last, so the tint never dims it.
            Using p As New Pen(t.Border)
                g.DrawPath(p, path)
            End Using
        End Using
    End Sub

End Class
