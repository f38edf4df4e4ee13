' The Colours page keeps its controls and the shared AppHost.Settings in step in both directions.
' Each user change goes into the tint returned by Editing; then AppHost.Sunscreen.SettingsChanged
' is called and the settings are saved. SyncFromSettings copies settings back into the controls,
' with _loading set so the controls' own change events do not write those values back.
' BuildScreenButtons always runs before SyncFromSettings, because it can reset _editScreen, which
' SyncFromSettings reads. This happens on activation, on a language change and on a screen-button
' click. Sunscreen changes re-sync the page while it is visible, and display changes rebuild the
' buttons on the UI thread.
Imports Microsoft.Win32

''' <summary>
''' The Colours page.  The tint colour and strength for the day and
''' for the night are picked here, for every screen together or for
''' each screen on its own.  Each pick is applied and saved straight
''' away.
''' </summary>
Public Class ColoursScreen
    Inherits ScreenBase

    Private ReadOnly _daySwatches As New SwatchPalette()
    Private ReadOnly _dayStrength As New Slider()
    Private ReadOnly _dayPreview As New ColourPreview()
    Private ReadOnly _nightSwatches As New SwatchPalette()
    Private ReadOnly _nightStrength As New Slider()
    Private ReadOnly _nightPreview As New ColourPreview()
    Private ReadOnly _strip As New DayStrip()
    Private ReadOnly _show As New SegmentedControl()
    Private ReadOnly _same As New ToggleSwitch()
    Private ReadOnly _screenButtons As FlowLayoutPanel = Ui.Row(True)
    Private ReadOnly _screenEnabled As New ToggleSwitch()
    Private ReadOnly _positionText As Label = Ui.Label("", True)
    Private ReadOnly _adjust As ModernButton = ModernButton.Create("screens.adjust", ButtonKind.Secondary, Glyphs.Move)
    Private ReadOnly _whole As ModernButton = ModernButton.Create("screens.whole", ButtonKind.Ghost, Glyphs.Restore)
    Private ReadOnly _singleNote As Label = Ui.Label("screens.single", True)

    ''' <summary>
    ''' Index of the screen whose settings the controls show and edit. BuildScreenButtons sets it
    ''' back to 0 when it is past the current screen count, so with two screens a value of 2 becomes
    ''' 0.
    ''' </summary>
    Private _editScreen As Integer
    ''' <summary>
    ''' True only while SyncFromSettings is filling the controls. The change handlers return early
    ''' then, so a value set from settings is not applied and saved again as if the user had picked
    ''' it.
    ''' </summary>
    Private _loading As Boolean

    Public Sub New()
        TitleKey = "colours.title"
        SubtitleKey = "colours.subtitle"
        AddHandler AddHeaderButton("colours.reset", ButtonKind.Ghost, Glyphs.Restore).Click, AddressOf ResetClicked

        ' The two colour cards sit side by side on the first row,
        ' the strip card and the screens card below them.  The
        ' first row's height is only a starting point; it is
        ' snapped to the cards' real height once they know it.
        Dim columns As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 2,
            .BackColor = Color.Transparent
        }
        columns.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        columns.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        columns.RowStyles.Add(New RowStyle(SizeType.Absolute, 300))
        columns.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim dayCard = ColourCard("colours.dayCard", "colours.dayHint",
            _daySwatches, _dayStrength, _dayPreview, ColourMath.DayColours)
        Dim nightCard = ColourCard("colours.nightCard", "colours.nightHint",
            _nightSwatches, _nightStrength, _nightPreview, ColourMath.NightColours)

        columns.Controls.Add(dayCard, 0, 0)
        columns.Controls.Add(nightCard, 1, 0)

        ' The first row is made tall enough for the taller of the
        ' two colour cards' contents whenever either of them resizes.
        Dim fitRow As New System.Action(Sub()
                                            ' The row is left alone until Dpi.IsScaled reports the
                                            ' day card scaled.
                                            If Dpi.IsScaled(dayCard) Then
                                                ' The target is the taller body's bottom plus the
                                                ' card's bottom padding, its vertical margin and 4
                                                ' scaled pixels. For example, bodies ending at 280
                                                ' and 310 with padding 16 and margin 6 at 100% give
                                                ' 310 + 16 + 6 + 4 = 336.
                                                Dim target As Integer = Math.Max(dayCard.Controls(0).Bottom,
                                                    nightCard.Controls(0).Bottom) + dayCard.Padding.Bottom +
                                                    dayCard.Margin.Vertical + Dpi.Px(dayCard, 4)
                                                ' The one-pixel tolerance stops rounding differences
                                                ' from setting the height again and starting another
                                                ' layout pass.
                                                If Math.Abs(columns.RowStyles(0).Height - target) > 1 Then
                                                    columns.RowStyles(0).Height = target
                                                End If
                                            End If
                                        End Sub)
        ' Both bodies are watched because either one can be the taller.
        AddHandler dayCard.Controls(0).SizeChanged, Sub() fitRow.Invoke()
        AddHandler nightCard.Controls(0).SizeChanged, Sub() fitRow.Invoke()

        Dim stripCard As New Card With {.Dock = DockStyle.Fill, .AutoScroll = True}
        stripCard.SetTitle("colours.stripCard")
        Dim stripBody = Ui.Column(0)
        stripBody.Location = New Point(16, 40)
        stripBody.Controls.Add(Ui.Label("colours.stripHint", True))
        _strip.Width = 2000
        stripBody.Controls.Add(_strip)
        _show.SetOptions("colours.showNow", "colours.showDay", "colours.showNight")
        stripBody.Controls.Add(Ui.Stack("colours.showOnScreens", _show, 0))
        stripCard.Controls.Add(stripBody)
        Fit.Column(stripCard, stripBody, 0)
        columns.Controls.Add(stripCard, 0, 1)

        Dim screensCard As New Card With {.Dock = DockStyle.Fill, .AutoScroll = True}
        screensCard.SetTitle("screens.card")
        Dim screensBody = Ui.Column(0)
        screensBody.Location = New Point(16, 40)
        screensBody.Controls.Add(_singleNote)
        _same.Width = 380
        _same.Height = 30
        Loc.Bind(_same, "screens.same")
        screensBody.Controls.Add(_same)
        screensBody.Controls.Add(_screenButtons)
        _screenEnabled.Width = 380
        _screenEnabled.Height = 30
        Loc.Bind(_screenEnabled, "screens.showHere")
        screensBody.Controls.Add(_screenEnabled)
        screensBody.Controls.Add(_positionText)
        Dim adjustRow = Ui.Row(False)
        _adjust.Margin = New Padding(0, 4, 8, 0)
        _whole.Margin = New Padding(0, 4, 0, 0)
        adjustRow.Controls.Add(_adjust)
        adjustRow.Controls.Add(_whole)
        screensBody.Controls.Add(adjustRow)
        screensBody.Controls.Add(Ui.Label("screens.adjustHint", True))
        screensCard.Controls.Add(screensBody)
        Fit.Column(screensCard, screensBody, 0)
        columns.Controls.Add(screensCard, 1, 1)

        Content.Controls.Add(columns)

        ' Preview events pass True, so a hovered colour is applied to the screens but not saved.
        ' ColourPicked saves it.
        AddHandler _daySwatches.ColourPicked, Sub(s, c) ColourChosen(True, c)
        AddHandler _daySwatches.ColourPreview, Sub(s, c) ColourChosen(True, c, True)
        AddHandler _nightSwatches.ColourPicked, Sub(s, c) ColourChosen(False, c)
        AddHandler _nightSwatches.ColourPreview, Sub(s, c) ColourChosen(False, c, True)
        AddHandler _dayStrength.ValueChanged, AddressOf DayStrengthChanged
        AddHandler _nightStrength.ValueChanged, AddressOf NightStrengthChanged
        AddHandler _show.SelectedIndexChanged, AddressOf ShowChanged
        AddHandler _same.Toggled, AddressOf SameToggled
        AddHandler _screenEnabled.Toggled, AddressOf ScreenEnabledToggled
        AddHandler _adjust.Click, AddressOf AdjustClicked
        AddHandler _whole.Click, AddressOf WholeClicked
        ' Any change reported by the sunscreen, such as an adjustment finishing, refreshes the
        ' controls through SunscreenChanged.
        AddHandler AppHost.Sunscreen.Changed, AddressOf SunscreenChanged
        ' SystemEvents can raise this event off the UI thread, so ScreensChanged hands the rebuild
        ' to BeginInvoke.
        AddHandler SystemEvents.DisplaySettingsChanged, AddressOf ScreensChanged
        ' A language change rebuilds the buttons so their numbered labels are re-formatted, then
        ' re-syncs the rest of the page.
        Loc.OnChange(Me, Sub()
                             BuildScreenButtons()
                             SyncFromSettings()
                         End Sub)
    End Sub

    ''' <summary>
    ''' One day-or-night card, its swatches, strength and preview
    ''' stacked with the hint above them.
    ''' </summary>
    Private Function ColourCard(titleKey As String, hintKey As String, swatches As SwatchPalette,
                                strength As Slider, preview As ColourPreview,
                                colours As Color()) As Card
        Dim card As New Card With {.Dock = DockStyle.Fill, .AutoScroll = True}
        card.SetTitle(titleKey)
        Dim body = Ui.Column(0)
        body.Location = New Point(16, 40)
        body.Controls.Add(Ui.Label(hintKey, True))
        swatches.Colours = colours
        swatches.Width = 340
        body.Controls.Add(swatches)
        body.Controls.Add(Ui.Label("colours.strength", True))
        ' Strength runs from 0 to AppSettings.MaxStrength and is shown as a percentage, so 40
        ' reads "40 %". Page steps move it by 5.
        strength.Minimum = 0
        strength.Maximum = AppSettings.MaxStrength
        strength.LargeChange = 5
        strength.ShowValue = True
        strength.ValueFormat = Function(v) String.Format("{0} %", v)
        strength.Width = 340
        body.Controls.Add(strength)
        preview.Width = 340
        preview.Height = 52
        body.Controls.Add(preview)
        card.Controls.Add(body)
        Fit.Column(card, body, 380)
        Return card
    End Function

    Private ReadOnly Property Editing As ScreenTint
        Get
            Return AppHost.Settings.ColoursFor(_editScreen)
        End Get
    End Property

    ' Where the colour picks are kept: with all screens together
    ' they are one, otherwise each screen has its own.
    Private ReadOnly Property ColoursIndex As Integer
        Get
            ' With the same colours on every screen, this gives 0 whichever screen is selected, so
            ' the day strip draws screen 0's picks.
            Return If(AppHost.Settings.SameOnAllScreens, 0, _editScreen)
        End Get
    End Property

    Private Sub ColourChosen(day As Boolean, c As Color, Optional preview As Boolean = False)
        If _loading Then Return
        If day Then
            ' Only the red, green and blue of the picked colour are kept, and alpha is forced to
            ' 255. A swatch with alpha 128 is stored fully opaque.
            Editing.DayColour = Color.FromArgb(255, c)
        Else
            Editing.NightColour = Color.FromArgb(255, c)
        End If
        ShowPhase(day)
        AppHost.Sunscreen.SettingsChanged()
        ' A colour pick is saved at once, while a preview is applied but left unsaved.
        If Not preview Then AppHost.SaveSettings()
    End Sub

    Private Sub StrengthChosen(day As Boolean, value As Integer)
        If _loading Then Return
        If day Then
            Editing.DayStrength = value
        Else
            Editing.NightStrength = value
        End If
        ShowPhase(day)
        AppHost.Sunscreen.SettingsChanged()
        ' Strength comes from the slider's ValueChanged, which can fire many times in a row. It
        ' goes through SaveSettingsSoon rather than the immediate SaveSettings used for colour
        ' picks.
        AppHost.SaveSettingsSoon()
    End Sub

    ' Picking a colour or a strength always shows what it will
    ' look like, switching to show the day or night phase as if
    ' that part of the day were underway.
    Private Sub ShowPhase(day As Boolean)
        Dim kind = If(day, PreviewKind.Day, PreviewKind.Night)
        ' SetPreview is skipped when that phase is already being previewed.
        If AppHost.Sunscreen.Preview <> kind Then
            AppHost.Sunscreen.SetPreview(kind, 0)
        End If
    End Sub

    Private Sub SameToggled(sender As Object, e As EventArgs)
        If _loading Then Return
        Dim settings = AppHost.Settings
        If _same.IsOn Then
            ' Copy this screen's colours to every screen.
            Dim source = settings.ScreenAt(_editScreen)
            settings.ScreenAt(0).CopyColoursFrom(source)
            For Each other In settings.Screens
                other.CopyColoursFrom(source)
            Next
        Else
            ' Each screen starts from the first screen's current
            ' colours rather than most likely different ones.
            Dim source = settings.ScreenAt(0)
            ' The bound is the number of screens now connected. With three screens, screens 1 and
            ' 2 take screen 0's colours.
            For i As Integer = 1 To ScreenLayout.ScreensPrimaryFirst().Count - 1
                settings.ScreenAt(i).CopyColoursFrom(source)
            Next
        End If
        ' The flag is written only after the colours are copied, and then the result is applied
        ' and saved.
        settings.SameOnAllScreens = _same.IsOn
        AppHost.Sunscreen.SettingsChanged()
        AppHost.SaveSettings()
    End Sub

    Private Sub ResetClicked(sender As Object, e As EventArgs)
        ' Declining the warning leaves everything unchanged. Accepting resets the colours of every
        ' screen in Settings.Screens, not only the one being edited.
        If Not Ask.YesNoWarning(FindForm(), "colours.resetConfirm") Then Return
        For Each screen In AppHost.Settings.Screens
            screen.ResetColours()
        Next
        AppHost.Sunscreen.SettingsChanged()
        AppHost.SaveSettings()
    End Sub

    Private Sub BuildScreenButtons()
        _screenButtons.SuspendLayout()
        ' ToList takes a snapshot first, because disposing a control removes it from Controls,
        ' which would change the collection during the loop.
        For Each ctl In _screenButtons.Controls.Cast(Of Control)().ToList()
            ctl.Dispose()
        Next
        Dim count = ScreenLayout.ScreensPrimaryFirst().Count
        ' This runs before SyncFromSettings reads Editing, so a screen that has gone away is never
        ' looked up by a stale index.
        If _editScreen >= count Then _editScreen = 0
        ' A single screen gets no buttons. Only the _singleNote label is shown instead.
        If count > 1 Then
            For i As Integer = 0 To count - 1
                ' Each click handler needs its own copy, because the lambda would otherwise share
                ' the one loop variable and see its final value.
                Dim index = i
                Dim b As ModernButton = ModernButton.Create("", If(index = _editScreen, ButtonKind.Primary, ButtonKind.Secondary), Glyphs.Monitor)
                b.Text = Loc.F("screens.screenN", index + 1)
                b.Margin = New Padding(0, 4, 6, 6)
                ' A click selects that screen and rebuilds the buttons so it becomes the Primary
                ' one. It then syncs the controls to that screen's settings.
                AddHandler b.Click, Sub()
                                        _editScreen = index
                                        BuildScreenButtons()
                                        SyncFromSettings()
                                    End Sub
                _screenButtons.Controls.Add(b)
            Next
        End If
        For Each ctl As Control In _screenButtons.Controls
            ' These buttons are created after the page was scaled and themed, so scaling and theme
            ' are applied to them here.
            Dpi.ScaleNew(ctl, Me)
        Next
        ThemeManager.Apply(_screenButtons)
        _screenButtons.ResumeLayout(True)

        ' Visibility is set after ResumeLayout. With one screen the note shows and the toggle and
        ' buttons hide; with two or more, the reverse.
        _singleNote.Visible = count <= 1
        _same.Visible = count > 1
        _screenButtons.Visible = count > 1
    End Sub

    Private Sub SyncFromSettings()
        Dim settings = AppHost.Settings
        Dim tint = Editing
        _loading = True

        _daySwatches.SelectedColour = tint.DayColour
        _nightSwatches.SelectedColour = tint.NightColour
        ' A strength is assigned only when it differs from the slider's current value.
        If _dayStrength.Value <> tint.DayStrength Then _dayStrength.Value = tint.DayStrength
        If _nightStrength.Value <> tint.NightStrength Then _nightStrength.Value = tint.NightStrength
        _dayPreview.ShowOverlay(tint.DayColour, tint.DayStrength)
        _nightPreview.ShowOverlay(tint.NightColour, tint.NightStrength)
        _strip.ScreenIndex = ColoursIndex
        _strip.Invalidate()

        _same.SetSilently(settings.SameOnAllScreens)
        Dim selected = settings.ScreenAt(_editScreen)
        _screenEnabled.SetSilently(selected.Enabled)
        Dim count = ScreenLayout.ScreensPrimaryFirst().Count
        ' Empty bounds mean the tint covers the whole screen. Otherwise the text reports the
        ' covered area, for example 1280 by 720.
        _positionText.Text = If(selected.Bounds.IsEmpty,
            Loc.T("screens.coversWhole"),
            Loc.F("screens.coversPart", selected.Bounds.Width, selected.Bounds.Height))
        ' Adjust is disabled while an adjustment is running, or when _editScreen is not below the
        ' connected screen count.
        _adjust.Enabled = Not AppHost.Sunscreen.IsAdjusting AndAlso _editScreen < count
        _whole.Visible = Not selected.Bounds.IsEmpty
        ' The current preview picks the segment: Day is 1, Night is 2, and anything else is 0
        ' ("now").
        Select Case AppHost.Sunscreen.Preview
            Case PreviewKind.Day : _show.SelectedIndex = 1
            Case PreviewKind.Night : _show.SelectedIndex = 2
            Case Else : _show.SelectedIndex = 0
        End Select

        _loading = False
    End Sub

    Public Overrides Sub OnActivated()
        MyBase.OnActivated()
        BuildScreenButtons()
        SyncFromSettings()
    End Sub

    Public Overrides Sub OnDeactivated()
        MyBase.OnDeactivated()
        ' Leaving the page ends any day or night preview started from it.
        AppHost.Sunscreen.EndPreview()
    End Sub

    Private Sub DayStrengthChanged()
        StrengthChosen(True, _dayStrength.Value)
    End Sub

    Private Sub NightStrengthChanged()
        StrengthChosen(False, _nightStrength.Value)
    End Sub

    Private Sub ShowChanged()
        If _loading Then Return
        Dim kinds = {PreviewKind.None, PreviewKind.Day, PreviewKind.Night}
        ' The index is clamped to 0..2, so a selection of -1 maps to PreviewKind.None.
        AppHost.Sunscreen.SetPreview(kinds(Math.Max(0, Math.Min(2, _show.SelectedIndex))), 0)
    End Sub

    Private Sub ScreenEnabledToggled()
        If _loading Then Return
        AppHost.Settings.ScreenAt(_editScreen).Enabled = _screenEnabled.IsOn
        AppHost.Sunscreen.SettingsChanged()
        AppHost.SaveSettings()
    End Sub

    Private Sub AdjustClicked()
        ' The adjustment applies to the screen currently selected on this page.
        AppHost.Sunscreen.BeginAdjust(_editScreen)
    End Sub

    Private Sub WholeClicked()
        AppHost.Sunscreen.CoverWholeScreen(_editScreen)
        ' The new whole-screen bounds are saved straight away.
        AppHost.SaveSettings()
    End Sub

    Private Sub SunscreenChanged()
        ' While the page is hidden, changes are skipped; OnActivated syncs the page when it is
        ' shown again.
        If Visible Then SyncFromSettings()
    End Sub

    Private Sub ScreensChanged()
        ' BeginInvoke needs a window handle. Before one exists the rebuild is skipped, and
        ' OnActivated builds the buttons anyway.
        If Not IsHandleCreated Then Return
        BeginInvoke(New System.Action(Sub() BuildScreenButtons()))
    End Sub

End Class
