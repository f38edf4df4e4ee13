' Draws a row of selectable segments inside one rounded outline, with labels translated from
' localization keys through Loc.T. SetOptions stores the keys, and RefreshTexts translates them,
' resizes and repaints. SegmentRects recomputes each segment's bounds from the measured text on
' every hit test and paint, so hover, clicks and drawing always match the current texts and font.
' Clicks and the arrow keys both go through the SelectedIndex setter, which raises
' SelectedIndexChanged.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

<DefaultEvent("SelectedIndexChanged")>
Public Class SegmentedControl
    Inherits Control
    Implements IThemed

    ''' <summary>
    ''' _keys holds localization keys, and _texts holds their translations at the same indices;
    ''' RefreshTexts rebuilds _texts from _keys.
    ''' </summary>
    Private ReadOnly _keys As New List(Of String)
    Private ReadOnly _texts As New List(Of String)
    ''' <summary>
    ''' The setter does no range check, so an index outside the options leaves no segment
    ''' highlighted.
    ''' </summary>
    Private _selected As Integer = 0
    ''' <summary>
    ''' -1 means the pointer is over no segment, which matches what FindIndex returns on a miss.
    ''' </summary>
    Private _hover As Integer = -1

    Public Event SelectedIndexChanged As EventHandler

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.Selectable, True)
        Font = Fonts.Strong
        AutoSize = True
        Margin = New Padding(0, 0, 0, 12)
        Cursor = Cursors.Hand
        TabStop = True
        ' Registering RefreshTexts with Loc.OnChange lets the labels be retranslated and
        ' remeasured when Loc reports a change.
        Loc.OnChange(Me, AddressOf RefreshTexts)
    End Sub

    Public Sub SetOptions(ParamArray keys As String())
        _keys.Clear()
        _keys.AddRange(keys)
        RefreshTexts()
    End Sub

    Private Sub RefreshTexts()
        _texts.Clear()
        For Each k In _keys
            _texts.Add(Loc.T(k))
        Next
        ' Size.Empty passes no constraint, so the control takes the full width its labels need.
        If AutoSize Then Size = GetPreferredSize(Size.Empty)
        Invalidate()
    End Sub

    Public Overrides Function GetPreferredSize(proposedSize As Size) As Size
        ' Each segment is its text width plus 28 logical pixels, and the extra 4 covers the
        ' 2-pixel inset on both sides used by SegmentRects. For example, labels 50 and 70 wide at
        ' factor 1 give 78 + 98 + 4 = 180.
        Dim total = _texts.Sum(Function(t) TextRenderer.MeasureText(t, Font).Width + Dpi.Px(Me, 28)) + 4
        Return New Size(Math.Max(total, Dpi.Px(Me, 40)), Dpi.Px(Me, 34))
    End Function

    Public Property SelectedIndex As Integer
        Get
            Return _selected
        End Get
        Set(v As Integer)
            ' Equal values return without repainting, so SelectedIndexChanged fires only on an
            ' actual change.
            If v <> _selected Then
                _selected = v
                Invalidate()
                RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
            End If
        End Set
    End Property

    Public Sub ApplyTheme(p As Palette) Implements IThemed.ApplyTheme
        Invalidate()
    End Sub

    Public ReadOnly Property ThemeChildren As Boolean Implements IThemed.ThemeChildren
        Get
            Return False
        End Get
    End Property

    Private Function SegmentRects() As List(Of Rectangle)
        Dim rects As New List(Of Rectangle)
        Dim x = 2
        For Each t In _texts
            Dim w = TextRenderer.MeasureText(t, Font).Width + Dpi.Px(Me, 28)
            ' Segments start at x = 2 and are inset 2 pixels top and bottom, inside the outline
            ' drawn by OnPaint.
            rects.Add(New Rectangle(x, 2, w, Height - 4))
            x += w
        Next
        Return rects
    End Function

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        Dim i = SegmentRects().FindIndex(Function(r) r.Contains(e.Location))
        ' The control repaints only when the hovered segment changes, not on every mouse move.
        If i <> _hover Then
            _hover = i
            Invalidate()
        End If
        MyBase.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        _hover = -1
        Invalidate()
        MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        Dim i = SegmentRects().FindIndex(Function(r) r.Contains(e.Location))
        ' A disabled control ignores the hit, but the base click is still raised.
        If i >= 0 AndAlso Enabled Then SelectedIndex = i
        MyBase.OnMouseClick(e)
    End Sub

    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        ' Marking Left and Right as input keys sends them to OnKeyDown instead of letting them
        ' move focus.
        If keyData = Keys.Left OrElse keyData = Keys.Right Then Return True
        Return MyBase.IsInputKey(keyData)
    End Function

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' Both guards keep the index within 0 to Count - 1, so arrows at either end do nothing.
        If e.KeyCode = Keys.Left AndAlso _selected > 0 Then SelectedIndex = SelectedIndex - 1
        If e.KeyCode = Keys.Right AndAlso _selected < _texts.Count - 1 Then SelectedIndex = SelectedIndex + 1
        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnGotFocus(e As EventArgs)
        MyBase.OnGotFocus(e)
        ' The outline colour depends on Focused, so a focus change needs a repaint.
        Invalidate()
    End Sub

    Protected Overrides Sub OnLostFocus(e As EventArgs)
        MyBase.OnLostFocus(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim p = ThemeManager.Current
        Dim g = e.Graphics
        ' Clearing to the parent's background fills the corners outside the rounded outline.
        g.Clear(Draw.ParentBack(Me))
        g.SmoothingMode = SmoothingMode.AntiAlias
        ' The half-pixel offset puts the 1-pixel pen on whole pixels, and the pen is Primary while
        ' focused.
        Using outer = Draw.RoundedRect(New RectangleF(0.5F, 0.5F, Width - 1.5F, Height - 1.5F), Dpi.Px(Me, 8)), bg As New SolidBrush(p.SurfaceAlt), br As New Pen(If(Focused, p.Primary, p.Border))
            g.FillPath(bg, outer) : g.DrawPath(br, outer)
        End Using
        Dim rects = SegmentRects()
        For i = 0 To rects.Count - 1
            Dim r = rects(i), sel = (i = _selected)
            If sel OrElse i = _hover Then
                ' The selected segment fills with Primary, or Disabled when disabled; a hovered
                ' segment that is not selected gets SurfaceAlt with 6% Ink mixed in.
                Using seg = Draw.RoundedRect(New RectangleF(r.X + 1, r.Y + 1, r.Width - 2, r.Height - 2), Dpi.Px(Me, 6)), sb As New SolidBrush(If(sel, If(Enabled, p.Primary, p.Disabled), Draw.Mix(p.SurfaceAlt, p.Ink, 0.06)))
                    g.FillPath(sb, seg)
                End Using
            End If
            ' Selected text uses OnPrimary for contrast with the filled segment; other text uses
            ' Ink, or Disabled when disabled.
            TextRenderer.DrawText(g, _texts(i), Font, r, If(sel, p.OnPrimary, If(Enabled, p.Ink, p.Disabled)), TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        Next
    End Sub
End Class
