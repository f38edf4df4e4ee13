' Flat, owner-drawn button whose colours come from the current theme palette and depend on its
' kind and on its hover, pressed, checked and enabled state. The mouse and enabled-change
' overrides only update flags and repaint; OnPaint reads those flags each time, so the whole look
' is decided at paint time. In toggle mode a click flips Checked before the Click event fires, and
' the checked look replaces the kind's colours. The shared Create functions build text, toggle and
' icon-only buttons and attach localized text or tooltips through Loc.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

<DefaultEvent("Click")>
Public Class ModernButton
    Inherits Button
    Implements IThemed

    Private _kind As ButtonKind = ButtonKind.Secondary
    Private _icon As String = ""
    ''' <summary>
    ''' Mouse flags only steer OnPaint; OnMouseLeave clears both, so dragging out while held drops
    ''' the pressed look.
    ''' </summary>
    Private _hover, _pressed, _checked, _isToggle, _iconOnly As Boolean

    Public Event CheckedChanged As EventHandler

    Public Sub New()
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint _
                 Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw _
                 Or ControlStyles.SupportsTransparentBackColor, True)
        FlatStyle = FlatStyle.Flat
        FlatAppearance.BorderSize = 0
        Cursor = Cursors.Hand
        Font = Fonts.Strong
        ' A starting height only; when AutoSize is on, OnTextChanged replaces Size with
        ' GetPreferredSize.
        Height = 36
        Margin = New Padding(0, 0, 8, 0)
        UseVisualStyleBackColor = False
    End Sub

    <DefaultValue(ButtonKind.Secondary)>
    Public Property Kind As ButtonKind
        Get
            Return _kind
        End Get
        Set(value As ButtonKind)
            _kind = value
            Invalidate()
        End Set
    End Property

    <DefaultValue("")>
    Public Property IconGlyph As String
        Get
            Return _icon
        End Get
        Set(value As String)
            ' Nothing is stored as an empty string, which HasIcon treats as no icon.
            _icon = If(value, "")
            Invalidate()
        End Set
    End Property

    <DefaultValue(False)>
    Public Property IsToggle As Boolean
        Get
            Return _isToggle
        End Get
        Set(value As Boolean)
            _isToggle = value
            Invalidate()
        End Set
    End Property

    <DefaultValue(False)>
    Public Property [Checked] As Boolean
        Get
            Return _checked
        End Get
        Set(value As Boolean)
            ' Setting the same value returns early, so CheckedChanged fires only on a real change.
            If _checked = value Then Return
            _checked = value
            Invalidate()
            RaiseEvent CheckedChanged(Me, EventArgs.Empty)
        End Set
    End Property

    <DefaultValue(False)>
    Public Property IconOnly As Boolean
        Get
            Return _iconOnly
        End Get
        Set(value As Boolean)
            _iconOnly = value
            Invalidate()
        End Set
    End Property

    Public Shared Function Create(textKey As String, kind As ButtonKind, Optional icon As String = "") As ModernButton
        Dim b = New ModernButton() With {
            .Kind = kind,
            .IconGlyph = icon,
            .AutoSize = True
        }
        ' An empty key makes no Loc binding, leaving Text for the caller to set.
        If textKey <> "" Then Loc.Bind(b, textKey)
        Return b
    End Function

    ''' <summary>
    ''' Built like a Secondary button from Create, then put into toggle mode so each click flips
    ''' Checked.
    ''' </summary>
    Public Shared Function CreateToggle(textKey As String, Optional icon As String = "") As ModernButton
        Dim b = Create(textKey, ButtonKind.Secondary, icon)
        b.IsToggle = True
        Return b
    End Function

    ''' <summary>
    ''' Fixed 34 by 34 square with a small margin and no AutoSize; the tooltip is bound only when
    ''' both a ToolTip and a non-empty key are given.
    ''' </summary>
    Public Shared Function CreateIcon(icon As String, tip As ToolTip, tipKey As String,
                                      Optional kind As ButtonKind = ButtonKind.Ghost) As ModernButton
        Dim b = New ModernButton() With {
            .Kind = kind,
            .IconGlyph = icon,
            .IconOnly = True,
            .Size = New Size(34, 34),
            .Margin = New Padding(2)
        }
        If tip IsNot Nothing AndAlso tipKey <> "" Then Loc.BindTip(tip, b, tipKey)
        Return b
    End Function

    ''' <summary>
    ''' Colours are read from ThemeManager.Current at paint time, so a repaint is all a theme change
    ''' needs and the palette argument is not kept.
    ''' </summary>
    Public Sub ApplyTheme(p As Palette) Implements IThemed.ApplyTheme
        Invalidate()
    End Sub

    Public ReadOnly Property ThemeChildren As Boolean Implements IThemed.ThemeChildren
        Get
            Return False
        End Get
    End Property

    Protected Overrides Sub OnClick(e As EventArgs)
        ' Checked flips before MyBase.OnClick raises Click, so Click handlers already see the new
        ' state.
        If _isToggle Then [Checked] = Not _checked
        MyBase.OnClick(e)
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        _hover = True : Invalidate() : MyBase.OnMouseEnter(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        _hover = False : _pressed = False : Invalidate() : MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        _pressed = True : Invalidate() : MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        _pressed = False : Invalidate() : MyBase.OnMouseUp(e)
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        Invalidate() : MyBase.OnEnabledChanged(e)
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        ' GetPreferredSize ignores its argument, so Size.Empty is passed only to satisfy the
        ' signature.
        If AutoSize Then Size = GetPreferredSize(Size.Empty)
        Invalidate()
    End Sub

    Private ReadOnly Property HasIcon As Boolean
        Get
            ' Without the icon font a set glyph is neither measured nor drawn, and the button lays
            ' out as text only.
            Return _icon <> "" AndAlso Fonts.Icon IsNot Nothing
        End Get
    End Property

    Public Overrides Function GetPreferredSize(proposedSize As Size) As Size
        ' Icon-only buttons take a fixed square whatever their text is.
        If _iconOnly Then Return New Size(Dpi.Px(Me, 34), Dpi.Px(Me, 34))

        Dim textW = TextRenderer.MeasureText(Text, Font).Width
        ' Example, with Dpi.Px returning its input: text 60 wide plus an icon 16 wide gives 60 +
        ' 28 + 16 + 2 = 106 pixels.
        Dim w = textW + Dpi.Px(Me, 28)
        If HasIcon Then w += TextRenderer.MeasureText(_icon, Fonts.Icon).Width + Dpi.Px(Me, 2)
        Return New Size(w, Dpi.Px(Me, 36))
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim p = ThemeManager.Current
        Dim g = e.Graphics
        ' Clearing to the colour Draw.ParentBack gives fills the area outside the rounded path
        ' before the shape is drawn.
        g.Clear(Draw.ParentBack(Me))
        g.SmoothingMode = SmoothingMode.AntiAlias

        Dim fill As Color
        Dim fore As Color
        Dim border = Color.Empty
        ' Each kind picks fill and text colour; only Danger and the Case Else branch, which covers
        ' Secondary, set a border, and pressed takes priority over hover where a kind tells them
        ' apart.
        Select Case _kind
            Case ButtonKind.Primary
                fill = If(_pressed, p.PrimaryPressed, If(_hover, p.PrimaryHover, p.Primary))
                fore = p.OnPrimary
            Case ButtonKind.Success
                fill = If(_hover OrElse _pressed, Draw.Mix(p.Success, Color.Black, 0.12), p.Success)
                fore = Color.White
            Case ButtonKind.Danger
                fill = If(_hover OrElse _pressed, p.DangerSoft, p.Surface)
                fore = p.Danger
                border = Draw.Mix(p.Danger, p.Surface, 0.6)
            Case ButtonKind.Ghost
                ' Ghost hover tint is mixed from the parent's back colour rather than the palette
                ' surface, so it follows whatever the button sits on.
                fill = If(_pressed, p.PrimarySoft, If(_hover, Draw.Mix(Draw.ParentBack(Me), p.Ink, 0.08), Color.Transparent))
                fore = p.Ink
            Case ButtonKind.OnDark
                ' OnDark uses translucent white overlays, alpha 60 when pressed and 35 on hover,
                ' so the dark background shows through.
                fill = If(_pressed, Color.FromArgb(60, 255, 255, 255), If(_hover, Color.FromArgb(35, 255, 255, 255), Color.Transparent))
                fore = p.NavFore
            Case Else
                fill = If(_pressed, p.PrimarySoft, If(_hover, p.SurfaceAlt, p.Surface))
                fore = p.Ink
                border = p.Border
        End Select

        ' A checked toggle swaps in the primary fill and text colours and drops any border,
        ' whatever its kind.
        If _isToggle AndAlso [Checked] Then
            fill = If(_hover, p.PrimaryHover, p.Primary)
            fore = p.OnPrimary
            border = Color.Empty
        End If
        ' Disabled colours are applied last, so they win over both the kind and the checked look;
        ' Ghost and OnDark go fully transparent.
        If Not Enabled Then
            fill = If(_kind = ButtonKind.Primary, Draw.Mix(p.Primary, p.Surface, 0.55),
                      If(_kind = ButtonKind.OnDark OrElse _kind = ButtonKind.Ghost, Color.Transparent, p.SurfaceAlt))
            fore = If(_kind = ButtonKind.Primary, Draw.Mix(p.OnPrimary, p.Surface, 0.3), p.Disabled)
        End If

        Using path = Draw.RoundedRect(New RectangleF(0.5F, 0.5F, Width - 1.5F, Height - 1.5F), Dpi.Px(Me, 6))
            ' A fill with alpha 0 is skipped, leaving the cleared parent colour visible.
            If fill.A > 0 Then
                Using br As New SolidBrush(fill)
                    g.FillPath(br, path)
                End Using
            End If

            ' Borders are drawn only while enabled, so a disabled Danger or Secondary button shows
            ' no outline.
            If Not border.IsEmpty AndAlso Enabled Then
                Using pen As New Pen(border)
                    g.DrawPath(pen, path)
                End Using
            End If

            ' The focus ring traces the same path at width 2, and only while ShowFocusCues is
            ' true.
            If Focused AndAlso ShowFocusCues Then
                Using fp As New Pen(If(_kind = ButtonKind.OnDark, p.NavFore, p.Primary), 2.0F)
                    g.DrawPath(fp, path)
                End Using
            End If
        End Using

        If _iconOnly Then
            If HasIcon Then
                TextRenderer.DrawText(g, _icon, Fonts.Icon, ClientRectangle, fore,
                                      TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
            End If
            ' Icon-only buttons never draw Text, even when it is set.
            Return
        End If

        ' Icon and text are centered together as one block.
        Dim tsize = TextRenderer.MeasureText(g, Text, Font)
        Dim iconW = 0
        If HasIcon Then iconW = TextRenderer.MeasureText(g, _icon, Fonts.Icon).Width
        Dim totalW = tsize.Width + iconW
        ' Example: a 120-wide button and an 80-wide block give startX (120 - 80) \ 2 = 20; a block
        ' wider than the button clamps startX to 4 so its start stays visible.
        Dim startX = Math.Max(4, (Width - totalW) \ 2)

        If HasIcon Then
            TextRenderer.DrawText(g, _icon, Fonts.Icon,
                                  New Rectangle(startX, 0, iconW, Height), fore,
                                  TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
            startX += iconW
        End If
        ' Text width is what remains up to a 4-pixel right margin, clamped at 0, and overflow ends
        ' in an ellipsis.
        TextRenderer.DrawText(g, Text, Font,
                              New Rectangle(startX, 0, Math.Max(0, Width - startX - 4), Height), fore,
                              TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
    End Sub

End Class
