''' <summary>
''' Card whose header band toggles Expanded when clicked. The caret at the right shows the
''' state.
''' </summary>
Public Class CollapsibleCard
    Inherits Card

    Private _expanded As Boolean = True
    Private _expandedHeight As Integer

    Public Event ExpandedChanged As EventHandler

    Public Sub New()
        Cursor = Cursors.Default
    End Sub

    Public Property Expanded As Boolean
        Get
            Return _expanded
        End Get
        Set(value As Boolean)
            If _expanded = value Then Return
            ' The height is captured only when collapsing, so expanding restores the last
            ' expanded height.
            If Not value Then _expandedHeight = Height
            _expanded = value
            ' Children are hidden, not removed, so their state survives collapsing.
            For Each c As Control In Controls
                c.Visible = value
            Next
            ' A Fill-docked card is sized by its parent, so only the children are hidden.
            ' Example at 100%: collapsed 40 px, expanded at least 60 px.
            If Dock <> DockStyle.Fill Then
                Height = If(value, Math.Max(_expandedHeight, Dpi.Px(Me, HeaderHeight) + 20),
                            Dpi.Px(Me, HeaderHeight))
            End If
            Invalidate()
            RaiseEvent ExpandedChanged(Me, EventArgs.Empty)
        End Set
    End Property

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        ' Only clicks in the header band toggle. Clicks in the body pass through unchanged.
        If e.Y < Dpi.Px(Me, HeaderHeight) Then Expanded = Not Expanded
        MyBase.OnMouseClick(e)
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        Cursor = If(e.Y < Dpi.Px(Me, HeaderHeight), Cursors.Hand, Cursors.Default)
        MyBase.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        If Fonts.Icon IsNot Nothing Then
            Dim caret As String = If(_expanded, Glyphs.ChevronDown, Glyphs.ChevronRight)
            TextRenderer.DrawText(e.Graphics, caret, Fonts.Icon,
                                  New Rectangle(Width - Dpi.Px(Me, 36), 0, Dpi.Px(Me, 24), Dpi.Px(Me, HeaderHeight)),
                                  ThemeManager.Current.Muted,
                                  TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        End If
    End Sub

End Class
