''' <summary>A palette of colours drawn as clickable circular swatches: the selected
''' one gets a check mark and a halo, and a trailing "+" opens a custom colour
''' chooser that live-previews the colour being picked.</summary>
<System.ComponentModel.DefaultEvent("ColourPicked")>
Public Class SwatchPalette
    Inherits Control
    Implements IThemed

    ''' <summary>
    ''' Starts empty so painting and hit-testing work before any colours are assigned; the trailing
    ''' "+" cell then sits alone at index 0.
    ''' </summary>
    Private _colours() As Color = {}
    ''' <summary>
    ''' Empty means nothing is selected; SameColour never matches it, so no swatch gets a check mark
    ''' and the "+" stays dashed.
    ''' </summary>
    Private _selected As Color = Color.Empty
    ''' <summary>
    ''' Index into Rects(), -1 for none; an index equal to _colours.Length is the "+" cell.
    ''' </summary>
    Private _hover As Integer = -1
    Private ReadOnly _tip As New ToolTip()

    ''' <summary>Logical (unscaled) swatch diameter and the gap between swatches.</summary>
    Public Const Swatch As Integer = 30
    Public Const Gap As Integer = 8

    Public Sub New()
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.Selectable, True)
        Cursor = Cursors.Hand
        TabStop = True : Height = 36 : Margin = New Padding(0, 0, 0, 12)
        Loc.OnChange(Me, Sub() _tip.SetToolTip(Me, Loc.T("colour.customTip")))
    End Sub

    ''' <summary>The colours to show as swatches, in order.</summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Colours() As Color()
        Get
            Return _colours
        End Get
        Set(value As Color())
            ' A null array is stored as empty, so Rects() and OnPaint never need a null check.
            _colours = If(value, {}) : Invalidate()
        End Set
    End Property

    ''' <summary>The current colour to ring (an exact match of one swatch, or a
    ''' custom colour shown at the end of the row).</summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property SelectedColour() As Color
        Get
            Return _selected
        End Get
        Set(value As Color)
            _selected = value : Invalidate()
        End Set
    End Property

    Private Function Rects() As List(Of Rectangle)
        ' Wraps into rows. At 96 DPI with Width 200, perRow = 208 \ 38 = 5, so five colours plus
        ' "+" take two rows. Each cell is offset by 2 pixels to leave room for the ring.
        Dim s = Dpi.Px(Me, Swatch), spacing = Dpi.Px(Me, Gap)
        Dim perRow = Math.Max(1, (Width + spacing) \ (s + spacing)) ' always at least one swatch wide
        Dim list = New List(Of Rectangle)
        For i = 0 To _colours.Length ' the last cell is the "+" custom button
            list.Add(New Rectangle((i Mod perRow) * (s + spacing) + 2, (i \ perRow) * (s + spacing) + 2, s, s))
        Next
        Return list
    End Function

    Public Overrides Function GetPreferredSize(proposedSize As Size) As Size
        Dim r = Rects()
        ' Height is the lowest cell's bottom plus 4. For the two-row case: 38 + 2 + 30 + 4 = 74.
        Return New Size(Width, If(r.Count > 0, r.Max(Function(x) x.Bottom) + 4, 0))
    End Function

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        Dim h = GetPreferredSize(Size.Empty).Height
        ' Setting Height raises OnResize again, but h then equals Height, so the recursion stops
        ' after one step.
        If h > 0 AndAlso h <> Height Then Height = h
    End Sub

    Public Sub ApplyTheme(p As Palette) Implements IThemed.ApplyTheme
        Invalidate()
    End Sub

    Public ReadOnly Property ThemeChildren As Boolean Implements IThemed.ThemeChildren
        Get
            Return False
        End Get
    End Property

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        Dim i = Rects().FindIndex(Function(r) r.Contains(e.Location))
        If i <> _hover Then _hover = i : Invalidate()
        MyBase.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        _hover = -1 : Invalidate() : MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        Dim i = Rects().FindIndex(Function(r) r.Contains(e.Location))
        If i >= 0 Then Pick(i)
        MyBase.OnMouseClick(e)
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' The keyboard only reaches the custom chooser, because there is no focused-swatch index
        ' to pick from.
        If e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Space Then Pick(_colours.Length)
        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnGotFocus(e As EventArgs)
        MyBase.OnGotFocus(e) : Invalidate()
    End Sub

    Protected Overrides Sub OnLostFocus(e As EventArgs)
        MyBase.OnLostFocus(e) : Invalidate()
    End Sub

    ''' <summary>A swatch picks its colour at once; the "+" opens the custom
    ''' chooser, which live-previews the colour on the screen, and Cancel restores
    ''' the colour that was chosen when opened.</summary>
    Private Sub Pick(i As Integer)
        If i < _colours.Length Then
            SelectedColour = _colours(i)
            RaiseEvent ColourPicked(Me, _colours(i))
        Else
            ' Captured before the dialog opens: previews only raise ColourPreview and never change
            ' _selected, so this is the colour to restore on cancel.
            Dim original = _selected
            Using dlg As New LiveColourDialog()
                ' With nothing selected the chooser opens on white.
                dlg.Color = If(original.IsEmpty, Color.White, original)
                ' The dialog has 16 custom-colour slots and takes them as Win32 COLORREF values;
                ' extra swatches are dropped.
                dlg.CustomColors = _colours.Take(16).Select(Function(c) ColorTranslator.ToWin32(c)).ToArray()
                AddHandler dlg.ColourPreview, Sub(s, c) RaiseEvent ColourPreview(Me, c)
                If dlg.ShowDialog(FindForm()) = DialogResult.OK Then
                    SelectedColour = dlg.Color
                    RaiseEvent ColourPicked(Me, dlg.Color)
                ElseIf Not original.IsEmpty Then
                    ' Listeners restore the original colour after the live previews. With no
                    ' original selection, nothing is raised.
                    RaiseEvent ColourPreview(Me, original)
                End If
            End Using
        End If
    End Sub

    ''' <summary>A colour was picked.</summary>
    Public Event ColourPicked(sender As Object, colour As Color)

    ''' <summary>A colour is being previewed in the custom chooser (also raised
    ''' when cancelling it, with the original colour).</summary>
    Public Event ColourPreview(sender As Object, colour As Color)

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim t = ThemeManager.Current, g = e.Graphics
        g.Clear(Draw.ParentBack(Me))
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim r = Rects()
        Dim swatchSelected = False
        For i = 0 To _colours.Length - 1
            ' Set when any swatch matches, which means the selection is not a custom colour.
            Dim rc = r(i), c = _colours(i), matched = SameColour(c, _selected)
            swatchSelected = swatchSelected OrElse matched
            Using b As New SolidBrush(c), edge As New Pen(Draw.Mix(c, Color.Black, 0.25))
                g.FillEllipse(b, rc) : g.DrawEllipse(edge, rc)
            End Using
            If matched OrElse i = _hover Then
                Dim halo = Rectangle.Inflate(rc, Dpi.Px(Me, 3), Dpi.Px(Me, 3))
                ' Clamps the halo to the control, so a swatch on the edge gets a squeezed ring
                ' rather than a clipped one.
                halo.Intersect(New Rectangle(0, 0, Width - 1, Height - 1))
                Using hp As New Pen(If(matched, t.Primary, t.Muted), If(matched, 2.4F, 1.2F))
                    g.DrawEllipse(hp, halo)
                End Using
            End If
            If matched AndAlso Fonts.Icon IsNot Nothing Then _
                TextRenderer.DrawText(g, Glyphs.Accept, Fonts.Icon, rc, ColourMath.TextOn(c),
                                      TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
        Next
        ' The "+" cell shows the selection only when it matches no swatch. In that case it is
        ' filled with the colour and gets a solid primary ring.
        Dim rn = r(_colours.Length), customSelected = Not swatchSelected AndAlso Not _selected.IsEmpty
        If customSelected Then
            Using b As New SolidBrush(_selected) : g.FillEllipse(b, rn) : End Using
        End If
        Using np As New Pen(If(customSelected OrElse Focused, t.Primary, If(_hover = _colours.Length, t.Ink, t.Muted)),
                            If(customSelected, 2.4F, 1.2F)) With {.DashStyle = If(customSelected, Drawing2D.DashStyle.Solid, Drawing2D.DashStyle.Dash)}
            g.DrawEllipse(np, rn)
        End Using
        If Fonts.Icon IsNot Nothing Then _
            TextRenderer.DrawText(g, If(customSelected, Glyphs.Edit, Glyphs.Add), Fonts.Icon, rn,
                                  If(customSelected, ColourMath.TextOn(_selected), t.Muted),
                                  TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
    End Sub

    Private Shared Function SameColour(a As Color, b As Color) As Boolean
        ' Alpha is ignored; Empty never equals anything, even another Empty.
        Return Not a.IsEmpty AndAlso Not b.IsEmpty AndAlso a.R = b.R AndAlso a.G = b.G AndAlso a.B = b.B
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then _tip.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class

''' <summary>A colour dialog that reports the colour shown in its RGB fields as it
''' changes, live-previewing it on the screen before you confirm.</summary>
Public Class LiveColourDialog
    Inherits ColorDialog

    ''' <summary>The colour in the dialog changed (it's a preview, not
    ''' necessarily the final pick).</summary>
    Public Event ColourPreview(sender As Object, colour As Color)

    Private _last As Color = Color.Empty

    Public Sub New()
        FullOpen = True : AnyColor = True
    End Sub

    Protected Overrides Function HookProc(hWnd As IntPtr, msg As Integer, wparam As IntPtr, lparam As IntPtr) As IntPtr
        If msg = 307 Then ' WM_CTLCOLOREDIT
            ' The hook may receive a child control's handle; the RGB edit fields are looked up on
            ' the root dialog.
            Dim dlg = NativeMethods.GetAncestor(hWnd, 2) ' GA_ROOT
            If dlg = IntPtr.Zero Then dlg = hWnd
            Dim redOk As Integer, greenOk As Integer, blueOk As Integer
            ' The out value is the success flag, not the number; the number is the return value.
            Dim red = NativeMethods.GetDlgItemInt(dlg, 706, redOk, False) ' red field
            Dim green = NativeMethods.GetDlgItemInt(dlg, 707, greenOk, False) ' green field
            Dim blue = NativeMethods.GetDlgItemInt(dlg, 708, blueOk, False) ' blue field
            ' Only react when all three RGB fields hold valid numbers.
            If redOk <> 0 AndAlso greenOk <> 0 AndAlso blueOk <> 0 AndAlso red <= 255 AndAlso green <= 255 AndAlso blue <= 255 Then
                Dim c = Color.FromArgb(CInt(red), CInt(green), CInt(blue))
                ' WM_CTLCOLOREDIT arrives on every edit field repaint, so only an actual change is
                ' reported.
                If c <> _last Then _last = c : RaiseEvent ColourPreview(Me, c)
            End If
        End If
        Return MyBase.HookProc(hWnd, msg, wparam, lparam)
    End Function

End Class
