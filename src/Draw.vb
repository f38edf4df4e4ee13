' Provides small GDI+ helpers and a ToolStrip renderer whose colours follow the theme. The helpers
' build a rounded-rectangle path, blend two colours, and find the opaque background behind a
' control, falling back to the palette's Surface. The renderer and its nested colour table read
' ThemeManager.Current each time a colour is requested, so a theme switch shows on the next paint.
' ThemeManager.ApplyOne also assigns a new renderer to ToolStrips and context menus on every
' apply. Callers own the GraphicsPath that RoundedRect returns and must dispose it.
Option Strict On
Option Explicit On

Imports System.Drawing.Drawing2D

''' <summary>Small GDI+ rendering helpers for the custom-drawn controls.</summary>
Public NotInheritable Class Draw
    ''' <summary>
    ''' The private constructor means the class is only a holder for Shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Path for a rounded rectangle with radius <paramref name="radius"/>
    ''' </summary>
    Public Shared Function RoundedRect(ByVal r As RectangleF, ByVal radius As Single) As GraphicsPath
        ' The path is created before the size check, so an empty or negative rectangle returns an
        ' empty path rather than Nothing.
        Dim path As New GraphicsPath()
        If r.Width <= 0 OrElse r.Height <= 0 Then Return path
        ' d is the corner diameter, capped at the shorter side so that opposite arcs never
        ' overlap. For example, a 100x30 rectangle with radius 20 gives d = Min(40, 30) = 30, so
        ' the short ends become full semicircles.
        Dim d As Single = Math.Min(radius * 2, Math.Min(r.Width, r.Height))
        ' A non-positive radius gives square corners.
        If radius <= 0 OrElse d <= 0 Then
            path.AddRectangle(r)
            Return path
        End If
        ' The corners are added clockwise from the top-left, with GDI+ angles in degrees measured
        ' clockwise from the positive x-axis. Each arc sweeps 90 degrees, and the path joins
        ' consecutive arcs with straight edges.
        path.AddArc(r.X, r.Y, d, d, 180, 90)
        path.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        path.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        path.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        ' CloseFigure draws the left edge from the bottom-left arc back to the start point.
        path.CloseFigure()
        Return path
    End Function

    ''' <summary>Linear colour blend between two colors.</summary>
    Public Shared Function Mix(ByVal a As Color, ByVal b As Color, ByVal amount As Double) As Color
        ' Clamping amount to [0, 1] keeps every channel within 0..255, which FromArgb requires.
        ' Values outside the range act as the nearer endpoint.
        amount = Math.Max(0.0, Math.Min(1.0, amount))
        ' Each channel is computed as a + (b - a) * amount. CInt widens to Integer so the
        ' subtraction can go negative, and the final CInt rounds to the nearest integer. For
        ' example, R 200 to 100 at 0.25 gives 200 - 25 = 175.
        Return Color.FromArgb(
            CInt(a.A + (CInt(b.A) - a.A) * amount),
            CInt(a.R + (CInt(b.R) - a.R) * amount),
            CInt(a.G + (CInt(b.G) - a.G) * amount),
            CInt(a.B + (CInt(b.B) - a.B) * amount))
    End Function

    ''' <summary>Colour that a parent visually paints behind a child, used as the blend anchor
    ''' when animating a fill under a transparent host.</summary>
    Public Shared Function ParentBack(ByVal c As Control) As Color
        Dim p As Control = c.Parent
        While p IsNot Nothing
            ' Only fully opaque ancestors count, so Transparent and semi-transparent parents are
            ' skipped and the walk continues upward.
            If p.BackColor.A = 255 Then Return p.BackColor
            p = p.Parent
        End While
        ' This is reached when no ancestor is opaque or the control has no parent.
        Return ThemeManager.Current.Surface
    End Function
End Class

''' <summary>A ToolStrip renderer that follows the live theme.</summary>
Public Class ThemedToolStripRenderer
    Inherits ToolStripProfessionalRenderer

    Public Sub New()
        MyBase.New(New ThemedColorTable())
        ' False gives the strip square corners instead of the professional renderer's rounded
        ' ones.
        Me.RoundedEdges = False
    End Sub

    Protected Overrides Sub OnRenderItemText(ByVal e As ToolStripItemTextRenderEventArgs)
        ' The text colour is chosen at render time from the live palette, and disabled items use
        ' Disabled; the base renderer then draws with that colour.
        e.TextColor = If(e.Item.Enabled, ThemeManager.Current.Ink, ThemeManager.Current.Disabled)
        MyBase.OnRenderItemText(e)
    End Sub

    Protected Overrides Sub OnRenderArrow(ByVal e As ToolStripArrowRenderEventArgs)
        e.ArrowColor = ThemeManager.Current.Muted
        MyBase.OnRenderArrow(e)
    End Sub

    ''' <summary>ProfessionalColorTable that reads from ThemeManager.Current (for menu).</summary>
    Private NotInheritable Class ThemedColorTable
        Inherits ProfessionalColorTable

        ''' <summary>
        ''' P is re-read on every access and no palette is cached, so each colour below reflects the
        ''' current theme when painting occurs.
        ''' </summary>
        Private ReadOnly Property P As Palette
            Get
                Return ThemeManager.Current
            End Get
        End Property

        Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
            Get
                Return P.Surface
            End Get
        End Property
        Public Overrides ReadOnly Property MenuBorder As Color
            Get
                Return P.Border
            End Get
        End Property
        ''' <summary>
        ''' The selected and pressed border and both gradient stops all use PrimarySoft, which gives
        ''' a flat highlight with no gradient.
        ''' </summary>
        Public Overrides ReadOnly Property MenuItemBorder As Color
            Get
                Return P.PrimarySoft
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemSelected As Color
            Get
                Return P.PrimarySoft
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
            Get
                Return P.PrimarySoft
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
            Get
                Return P.PrimarySoft
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemPressedGradientBegin As Color
            Get
                Return P.PrimarySoft
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemPressedGradientEnd As Color
            Get
                Return P.PrimarySoft
            End Get
        End Property
        ''' <summary>
        ''' All three image-margin stops are Surface, so the icon column merges with the menu
        ''' background.
        ''' </summary>
        Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
            Get
                Return P.Surface
            End Get
        End Property
        Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
            Get
                Return P.Surface
            End Get
        End Property
        Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
            Get
                Return P.Surface
            End Get
        End Property
        ''' <summary>
        ''' The dark line is Border and the light line is Surface, so separators show as a single
        ''' line.
        ''' </summary>
        Public Overrides ReadOnly Property SeparatorDark As Color
            Get
                Return P.Border
            End Get
        End Property
        Public Overrides ReadOnly Property SeparatorLight As Color
            Get
                Return P.Surface
            End Get
        End Property
        Public Overrides ReadOnly Property ToolStripGradientBegin As Color
            Get
                Return P.Surface
            End Get
        End Property
        Public Overrides ReadOnly Property ToolStripGradientMiddle As Color
            Get
                Return P.Surface
            End Get
        End Property
        Public Overrides ReadOnly Property ToolStripGradientEnd As Color
            Get
                Return P.Surface
            End Get
        End Property
        Public Overrides ReadOnly Property MenuStripGradientBegin As Color
            Get
                Return P.Surface
            End Get
        End Property
        Public Overrides ReadOnly Property MenuStripGradientEnd As Color
            Get
                Return P.Surface
            End Get
        End Property
        ''' <summary>
        ''' The border matches the strip background, so no outline is visible.
        ''' </summary>
        Public Overrides ReadOnly Property ToolStripBorder As Color
            Get
                Return P.Surface
            End Get
        End Property
    End Class
End Class
