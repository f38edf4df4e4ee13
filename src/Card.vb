' Draws a themed surface panel with a rounded, bordered outline and an optional localized title in
' a header band at the top. SetTitle stores a key and registers a callback with Loc.OnChange that
' turns the key into text and repaints. It also pushes the top padding down to the header height
' so child controls sit below the title. Painting runs in two passes: the background pass clears
' to the parent's colour and draws the rounded fill and border, then OnPaint draws the title over
' it.
Imports System.Drawing.Drawing2D

Public Class Card
    Inherits Panel
    Implements IThemed

    Private _titleKey As String = ""
    Private _title As String = ""

    ''' <summary>
    ''' Passed through Dpi.Px at each use, so SetTitle, OnPaint and subclasses all size the header
    ''' band from this one value.
    ''' </summary>
    Protected HeaderHeight As Integer = 40
    Protected TitleFont As Font = Fonts.Section

    Public Sub New()
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint _
                 Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        Padding = New Padding(16)
        Margin = New Padding(0, 0, 12, 12)
        ThemeManager.SetRole(Me, SurfaceRole.Surface)
    End Sub

    Public Sub SetTitle(key As String)
        _titleKey = key
        Loc.OnChange(Me, Sub()
                             _title = Loc.T(_titleKey)
                             Invalidate()
                         End Sub)
        ' Only the top side changes, so left, right and bottom padding set earlier are kept.
        Padding = New Padding(Padding.Left, Dpi.Px(Me, HeaderHeight), Padding.Right, Padding.Bottom)
    End Sub

    Public ReadOnly Property TitleText As String
        Get
            Return _title
        End Get
    End Property

    Public Overridable Sub ApplyTheme(p As Palette) Implements IThemed.ApplyTheme
        BackColor = p.Surface
        ForeColor = p.Ink
        Invalidate()
    End Sub

    Public ReadOnly Property ThemeChildren As Boolean Implements IThemed.ThemeChildren
        Get
            Return True
        End Get
    End Property

    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        Dim p = ThemeManager.Current
        e.Graphics.Clear(Draw.ParentBack(Me))
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        Using path = Draw.RoundedRect(New RectangleF(0.5F, 0.5F, Width - 1.5F, Height - 1.5F), Dpi.Px(Me, 8))
            Using b As New SolidBrush(BackColor)
                Using pen As New Pen(p.Border)
                    e.Graphics.FillPath(b, path)
                    e.Graphics.DrawPath(pen, path)
                End Using
            End Using
        End Using
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' With no title set the header band stays blank, but it keeps its space only if SetTitle
        ' was called.
        If _title <> "" Then
            TextRenderer.DrawText(e.Graphics, _title, TitleFont,
                                  New Rectangle(Padding.Left, 0, Width - Padding.Horizontal, Dpi.Px(Me, HeaderHeight)),
                                  ThemeManager.Current.Ink,
                                  TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
        End If
    End Sub

End Class
