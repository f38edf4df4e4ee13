''' Application header: the live status indicator, the quick controls
''' (hide-to-tray, theme, language) and a bottom separator line.
Public Class TopBar
    Inherits Panel
    Implements IThemed

    Private ReadOnly _status As New StatusChip()
    Private ReadOnly _hide As New ModernButton()
    Private ReadOnly _theme As New ModernButton()
    Private ReadOnly _language As New ThemedComboBox()
    Private ReadOnly _themeMenu As New ContextMenuStrip()
    Private ReadOnly _tip As New ToolTip()
    ''' <summary>
    ''' Set only by SyncLanguage, so that LanguagePicked ignores a selection change made by code
    ''' rather than by the user.
    ''' </summary>
    Private _loading As Boolean

    Public Event HideClicked As EventHandler
    Public Event StatusClicked As EventHandler

    Public Sub New()
        ' ResizeRedraw makes the whole panel repaint on resize, so the bottom separator drawn in
        ' OnPaint always spans the current width.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw, True)
        Dock = DockStyle.Top
        Height = 60
        Padding = New Padding(20, 0, 16, 0)
        ThemeManager.SetRole(Me, SurfaceRole.Header)

        ' Left: status chip.
        Dim leftFlow As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill, .WrapContents = False, .FlowDirection = FlowDirection.LeftToRight,
            .Padding = New Padding(0, 15, 0, 0), .BackColor = Color.Transparent}
        leftFlow.Controls.Add(_status)
        ' A left click toggles the sunscreen and saves settings at once; right, middle or other
        ' buttons raise StatusClicked for the owner to handle instead.
        AddHandler _status.MouseClick, Sub(s As Object, e As MouseEventArgs)
                                           If e.Button = MouseButtons.Left Then
                                               AppHost.Sunscreen.Toggle()
                                               AppHost.SaveSettings()
                                           Else
                                               RaiseEvent StatusClicked(Me, EventArgs.Empty)
                                           End If
                                       End Sub

        ' Right: quick controls.
        Dim rightFlow As New FlowLayoutPanel With {
            .Dock = DockStyle.Right, .AutoSize = True, .WrapContents = False,
            .FlowDirection = FlowDirection.LeftToRight, .Padding = New Padding(0, 15, 0, 0),
            .BackColor = Color.Transparent}

        _hide.Kind = ButtonKind.Secondary
        _hide.IconGlyph = Glyphs.ChevronDown
        _hide.AutoSize = True
        _hide.Height = 30
        _hide.Margin = New Padding(0, 0, 8, 0)
        Loc.Bind(_hide, "top.hide")
        Loc.BindTip(_tip, _hide, "top.hideTip")
        AddHandler _hide.Click, Sub() RaiseEvent HideClicked(Me, EventArgs.Empty)

        _theme.Kind = ButtonKind.Ghost
        _theme.IconGlyph = Glyphs.Brightness
        _theme.IconOnly = True
        _theme.Size = New Size(34, 30)
        _theme.Margin = New Padding(6, 0, 4, 0)
        Loc.BindTip(_tip, _theme, "top.theme")
        ' The check marks set when the menu opens compare each item's position with the numeric
        ' ThemeMode, so they rely on positions 0, 1 and 2 lining up with these three values.
        For Each tm As ThemeMode In {ThemeMode.Light, ThemeMode.Dark, ThemeMode.Blue}
            ' Each item's handler captures its own local copy of the mode.
            Dim mode = tm
            Dim mi As New ToolStripMenuItem()
            Loc.Bind(mi, "theme." & mode.ToString().ToLowerInvariant())
            AddHandler mi.Click, Sub() ChangeTheme(mode)
            _themeMenu.Items.Add(mi)
        Next
        AddHandler _theme.Click, Sub()
                                     For Each m As ToolStripMenuItem In _themeMenu.Items
                                         ' Marks the item whose index equals
                                         ' CInt(ThemeManager.Mode); for example, if the mode's
                                         ' value is 1, the second item, Dark, is checked.
                                         m.Checked = (_themeMenu.Items.IndexOf(m) = CInt(ThemeManager.Mode))
                                     Next
                                     _themeMenu.Renderer = New ThemedToolStripRenderer()
                                     ' Opens the menu under the button's left edge, 2 pixels below
                                     ' its bottom.
                                     _themeMenu.Show(_theme, New Point(0, _theme.Height + 2))
                                 End Sub

        _language.Width = 120
        _language.Margin = New Padding(0, 1, 0, 0)
        ' Items are added in enum order, so a list index converts straight to an AppLanguage here,
        ' in SyncLanguage and in LanguagePicked.
        For Each l As AppLanguage In [Enum].GetValues(GetType(AppLanguage))
            _language.Items.Add(Loc.NativeName(l))
        Next
        ' The initial selection is set before the handler is attached, so it does not trigger a
        ' language change.
        _language.SelectedIndex = CInt(Loc.Language)
        AddHandler _language.SelectedIndexChanged, AddressOf LanguagePicked
        Loc.BindTip(_tip, _language, "top.language")

        rightFlow.Controls.Add(_hide)
        rightFlow.Controls.Add(_theme)
        rightFlow.Controls.Add(_language)

        Controls.Add(leftFlow)
        Controls.Add(rightFlow)

        ' The chip's state, text and swatch follow the sunscreen, and its text is redrawn on a
        ' language change too, since StatusText may be translated.
        AddHandler AppHost.Sunscreen.Changed, Sub() RefreshChips()
        AddHandler Loc.LanguageChanged, Sub()
                                            SyncLanguage()
                                            RefreshChips()
                                        End Sub
        Loc.OnChange(Me, AddressOf RefreshTips)
        RefreshChips()
    End Sub

    ''' <summary>
    ''' The choice is stored and saved before the palette is applied.
    ''' </summary>
    Private Sub ChangeTheme(mode As ThemeMode)
        AppHost.Settings.Theme = mode
        AppHost.SaveSettings()
        ThemeManager.SetMode(mode)
    End Sub

    Private Sub LanguagePicked(sender As Object, e As EventArgs)
        ' A negative index means nothing is selected; while _loading is set the change came from
        ' SyncLanguage and is ignored.
        If _loading OrElse _language.SelectedIndex < 0 Then Return
        Dim chosen = CType(_language.SelectedIndex, AppLanguage)
        ' Picking the language already active does nothing.
        If chosen <> Loc.Language Then AppHost.ChangeLanguage(chosen)
    End Sub

    Public Sub SyncLanguage()
        _loading = True
        ' Selecting by Loc.Language's numeric value relies on the list's enum ordering.
        _language.SelectedIndex = CInt(Loc.Language)
        _loading = False
    End Sub

    Private Sub RefreshChips()
        Dim s = AppHost.Sunscreen
        ' The chip shows Good while the tint is showing, Warning when it is on but paused, and
        ' Neutral when it is off.
        _status.State = If(s.IsShowing, ChipState.Good,
                        If(s.IsOn, ChipState.Warning, ChipState.Neutral))
        _status.Text = s.StatusText()
        ' While showing, the swatch takes the colour of the first TintNow entry; otherwise
        ' Color.Empty leaves no swatch colour.
        _status.Swatch = If(s.IsShowing, s.TintNow(0).Colour, Color.Empty)
    End Sub

    Private Sub RefreshTips()
        _tip.SetToolTip(_status, Loc.T("top.chipTip"))
    End Sub

    Public Sub ApplyTheme(p As Palette) Implements IThemed.ApplyTheme
        BackColor = p.HeaderBack
        ' Passing True also repaints the child controls, so the transparent flow panels pick up
        ' the new header colour.
        Invalidate(True)
    End Sub

    Public ReadOnly Property ThemeChildren As Boolean Implements IThemed.ThemeChildren
        Get
            ' Returning True asks the theme system to theme this bar's child controls as well.
            Return True
        End Get
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using pen As New Pen(ThemeManager.Current.Border)
            ' Drawn on row Height - 1, the last visible pixel row, in the current palette's border
            ' colour.
            e.Graphics.DrawLine(pen, 0, Height - 1, Width, Height - 1)
        End Using
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The tooltip and menu are never added to Controls, so they are not disposed with the
        ' children and must be released here.
        If disposing Then
            _tip.Dispose()
            _themeMenu.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
