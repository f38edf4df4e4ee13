' A schedule screen that edits the evening, bedtime and wake times and the morning length, draws
' them on a dial, and shows a live panel with an on/off toggle, pause and resume buttons and a
' try-out time slider. Edits go into AppHost.Settings, notify AppHost.Sunscreen through
' SettingsChanged, are saved, and are then read back into the controls by SyncTimes. SyncNow
' rebuilds the live panel when the controller raises Changed while the screen is visible, on a
' 20-second timer, and on activation. The shared _loading flag is raised whenever code writes into
' controls, so the change handlers do not treat those writes as user edits.
Imports System.Drawing.Drawing2D

''' <summary>Day clock, timings and "Now", in one place: the schedule.</summary>
Public Class ScheduleScreen
    Inherits ScreenBase

    Private ReadOnly _dial As New DaylightDial()
    Private ReadOnly _evening As New TimeStepper()
    Private ReadOnly _bedtime As New TimeStepper()
    Private ReadOnly _wake As New TimeStepper()
    Private ReadOnly _morning As New ThemedComboBox()
    Private ReadOnly _rulesNote As Label = Ui.Label("", True)
    Private ReadOnly _toggle As New ToggleSwitch()
    Private ReadOnly _phase As New Label() With {.AutoSize = True, .Font = Fonts.Section,
        .BackColor = Color.Transparent, .Margin = New Padding(0, 4, 0, 2)}
    Private ReadOnly _detail As Label = Ui.Label("", True)
    Private ReadOnly _pause As ModernButton = ModernButton.Create("now.pauseHour", ButtonKind.Secondary, Glyphs.Pause)
    Private ReadOnly _resume As ModernButton = ModernButton.Create("now.resume", ButtonKind.Primary, Glyphs.Play)
    Private ReadOnly _try As New Slider()
    Private ReadOnly _tips As New ToolTip()
    Private ReadOnly _backToNow As ModernButton =
        ModernButton.Create("now.backToNow", ButtonKind.Ghost, Glyphs.Refresh)
    ''' <summary>
    ''' 20000 ms is 20 seconds; each tick re-runs SyncNow so the phase text and minutes left keep
    ''' moving. It runs only between OnActivated and OnDeactivated.
    ''' </summary>
    Private ReadOnly _refresh As New Timer() With {.Interval = 20000}
    ''' <summary>
    ''' True only while SyncTimes or SyncNow push values into controls; the stepper, morning and
    ''' toggle handlers return early while it is set, so these writes are not saved again.
    ''' </summary>
    Private _loading As Boolean

    Public Sub New()
        TitleKey = "schedule.title"
        SubtitleKey = "schedule.subtitle"
        Dim reset As ModernButton = AddHeaderButton("schedule.reset", ButtonKind.Ghost, Glyphs.Restore)
        AddHandler reset.Click, AddressOf ResetClicked

        Dim grid As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 2,
            .BackColor = Color.Transparent}
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        ' Row 0 starts at a fixed 300 px; once the times card is DPI-scaled, fitCard resizes it to
        ' the card's content.
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 300))
        grid.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim dialCard As New Card() With {.Dock = DockStyle.Fill}
        dialCard.SetTitle("schedule.dialCard")
        _dial.Dock = DockStyle.Fill
        dialCard.Controls.Add(_dial)
        Dim dialHint As Label = Ui.Label("schedule.dialHint", True)
        dialHint.AutoSize = False : dialHint.Dock = DockStyle.Bottom : dialHint.Height = 40
        dialHint.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        dialCard.Controls.Add(dialHint)
        grid.Controls.Add(dialCard, 0, 0)
        ' The dial card spans both rows of column 0, while column 1 stacks the times card over the
        ' now card.
        grid.SetRowSpan(dialCard, 2)

        Dim timesCard As New Card() With {.Dock = DockStyle.Fill}
        timesCard.SetTitle("schedule.timesCard")
        ' The table is auto-sized, so the card hugs its content instead of
        ' reserving a fixed share of height that would sprawl empty.
        Dim timesTable As New TableLayoutPanel() With {
            .Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 3, .RowCount = 4,
            .BackColor = Color.Transparent}
        timesTable.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 34))
        timesTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        timesTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        Dim hintLabels As New List(Of Label)
        ' Rows run wake, evening, bedtime, morning; each row returns its hint label, and
        ' Fit.TableColumn receives them for column 1.
        hintLabels.Add(AddTimeRow(timesTable, 0, _wake, "times.wake", "times.wakeHint", "times.wakeTip", Color.FromArgb(245, 196, 40), Glyphs.Brightness))
        hintLabels.Add(AddTimeRow(timesTable, 1, _evening, "times.evening", "times.eveningHint", "times.eveningTip", Color.FromArgb(240, 140, 40), Glyphs.Brightness))
        hintLabels.Add(AddTimeRow(timesTable, 2, _bedtime, "times.bedtime", "times.bedtimeHint", "times.bedtimeTip", Color.FromArgb(52, 70, 140), Glyphs.Moon))
        _morning.Width = 160
        ' Items are bound in MorningChoices order, so a combo index is also an index into
        ' MorningChoices; the morning handler and SyncTimes both rely on this.
        Loc.BindItems(_morning, DaylightSchedule.MorningChoices.Select(Function(m) "morning." & m.ToString()).ToArray())
        hintLabels.Add(AddTimeRow(timesTable, 3, _morning, "times.morning", "times.morningHint",
            "times.morningTip", Color.FromArgb(150, 190, 240), Glyphs.Brightness))
        Fit.TableColumn(timesTable, 1, hintLabels.ToArray())
        _rulesNote.Dock = DockStyle.Top : _rulesNote.Margin = New Padding(0)
        _rulesNote.Padding = New Padding(0, 6, 0, 0)
        Loc.Bind(_rulesNote, "times.rules")
        Loc.BindTip(_tips, _rulesNote, "times.rulesTip")
        timesCard.Controls.Add(_rulesNote)
        timesCard.Controls.Add(timesTable)
        ' The table has no Dock.Fill child, so it never gets a stretch cycle
        ' that can rewrap its rule notes. Instead the scaled card holds its content
        ' (rows + notes + margins), and a capped width keeps the wrapped text
        ' from running past the card's edge.
        AddHandler timesCard.Resize, Sub() _rulesNote.MaximumSize =
            New Size(Math.Max(80, timesCard.ClientSize.Width - timesCard.Padding.Horizontal), 0)
        ' Row height wanted = card vertical padding + table height + note height + 4 scaled px +
        ' card vertical margin; for example 32 + 200 + 40 + 4 + 6 gives 282. Nothing changes until
        ' the card is scaled.
        Dim fitCard As New Action(Sub()
                                      If Not Dpi.IsScaled(timesCard) Then Return
                                      Dim want As Integer = timesCard.Padding.Vertical + timesTable.Height +
                                          _rulesNote.Height + Dpi.Px(timesCard, 4) + timesCard.Margin.Vertical
                                      ' The 1 px tolerance stops the row being reassigned on every
                                      ' size event that its own resize sets off.
                                      If Math.Abs(grid.RowStyles(0).Height - want) > 1.0F Then grid.RowStyles(0).Height = CSng(want)
                                  End Sub)
        ' Any of the three sizes can change the total, so each size event re-runs fitCard.
        AddHandler timesTable.SizeChanged, Sub() fitCard()
        AddHandler _rulesNote.SizeChanged, Sub() fitCard()
        AddHandler timesCard.SizeChanged, Sub() fitCard()
        grid.Controls.Add(timesCard, 1, 0)

        Dim nowCard As New Card() With {.Dock = DockStyle.Fill, .AutoScroll = True}
        nowCard.SetTitle("now.card")
        ' The column starts below the card's section heading — pinning it to the
        ' top edge had the toggle overlap the title.
        Dim nowColumn As FlowLayoutPanel = Ui.Column(0)
        ' 40 px down puts the column below the card's heading; 16 px matches the left inset.
        nowColumn.Location = New Point(16, 40)
        _toggle.Width = 380 : _toggle.Height = 30 : _toggle.Font = Fonts.Strong
        Loc.Bind(_toggle, "now.toggle")
        nowColumn.Controls.Add(_toggle)
        _phase.Margin = New Padding(0, 6, 0, 0) : nowColumn.Controls.Add(_phase)
        _detail.Margin = New Padding(0, 0, 0, 6) : nowColumn.Controls.Add(_detail)
        Dim actions As FlowLayoutPanel = Ui.Row(True)
        actions.Margin = New Padding(0, 0, 0, 6)
        _pause.Margin = New Padding(0, 0, 8, 4) : _resume.Margin = New Padding(0, 0, 8, 4)
        _backToNow.Margin = New Padding(0, 0, 8, 4)
        actions.Controls.Add(_pause) : actions.Controls.Add(_resume)
        actions.Controls.Add(_backToNow)
        nowColumn.Controls.Add(actions)
        Dim preview As FlowLayoutPanel = Ui.Row(False)
        preview.Margin = New Padding(0)
        Dim tryLabel As Label = Ui.Label("now.try", True)
        tryLabel.Margin = New Padding(0, 12, 10, 0)
        Loc.BindTip(_tips, _try, "now.tryHint")
        ' Slider, not a spinner: scrubbing the try-out time sweeps past sunset
        ' and bedtime, the dial tracking it.
        _try.Minimum = 0 : _try.Maximum = 23 * 60 + 45
        _try.SmallChange = 15 : _try.LargeChange = 60
        _try.ShowValue = True : _try.ValueFormat = Function(v) DaylightSchedule.FormatTime(v)
        _try.Width = 230
        preview.Controls.Add(tryLabel) : preview.Controls.Add(_try)
        nowColumn.Controls.Add(preview)
        nowCard.Controls.Add(nowColumn)
        Fit.Column(nowCard, nowColumn, 0)
        grid.Controls.Add(nowCard, 1, 1)

        Content.Controls.Add(grid)

        AddHandler _dial.TimesChanged, Sub() SyncTimes()
        AddHandler _evening.ValueChanged, Sub() TimeTyped(_evening)
        AddHandler _bedtime.ValueChanged, Sub() TimeTyped(_bedtime)
        AddHandler _wake.ValueChanged, Sub() TimeTyped(_wake)
        ' SelectedIndex is -1 when nothing is selected, and that case is ignored. Unlike the time
        ' steppers, this saves right away.
        AddHandler _morning.SelectedIndexChanged, Sub()
                                                      If _loading OrElse _morning.SelectedIndex < 0 Then Return
                                                      AppHost.Settings.MorningMinutes = DaylightSchedule.MorningChoices(_morning.SelectedIndex)
                                                      AppHost.Sunscreen.SettingsChanged()
                                                      AppHost.SaveSettings()
                                                  End Sub
        AddHandler _toggle.Toggled, Sub()
                                        If _loading Then Return
                                        AppHost.Sunscreen.SetOn(_toggle.IsOn)
                                        AppHost.SaveSettings()
                                    End Sub
        AddHandler _pause.Click, Sub() AppHost.Sunscreen.Pause(60)
        AddHandler _resume.Click, Sub() AppHost.Sunscreen.Resume()
        ' Dragging the slider previews the chosen minute of day. _backToNow ends the preview, and
        ' it is shown only while a time preview is active.
        AddHandler _try.Scroll, Sub() AppHost.Sunscreen.SetPreview(PreviewKind.Time, _try.Value)
        AddHandler _backToNow.Click, Sub() AppHost.Sunscreen.EndPreview()
        ' Off-screen changes are skipped; OnActivated runs a full sync when the screen returns.
        AddHandler AppHost.Sunscreen.Changed, Sub() If Visible Then SyncNow()
        AddHandler _refresh.Tick, Sub() SyncNow()
        ' A language change re-runs both syncs so that bound combo items and built status text are
        ' redrawn in the new language.
        Loc.OnChange(Me, Sub()
                             SyncTimes()
                             SyncNow()
                         End Sub)
    End Sub

    ''' <summary>One coloured, circled icon badge, then the label and hint,
    ''' then the input. Returns the hint label.</summary>
    Private Function AddTimeRow(table As TableLayoutPanel, row As Integer, stepper As Control,
                                key As String, hintKey As String, tipKey As String,
                                colour As Color, glyph As String) As Label
        ' Each row sizes to its tallest part: badge, text block or input.
        table.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        ' Badge at the stepper's height — its margins place its centre level with
        ' the other controls' middles.
        Dim badge As New Label() With {
            .Text = glyph, .Font = Fonts.Icon, .AutoSize = False, .Size = New Size(26, 26),
            .TextAlign = System.Drawing.ContentAlignment.MiddleCenter,
            .BackColor = colour, .ForeColor = ColourMath.TextOn(colour),
            .Margin = New Padding(0, 10, 0, 0)}
        LabelStyle.SetCustom(badge)
        ' Circle the square badge with an elliptic region; the region must
        ' track the label's size on every re-layout.
        Dim round As New Action(Sub()
                                    Using path As New GraphicsPath()
                                        path.AddEllipse(0, 0, badge.Width, badge.Height)
                                        badge.Region = New Region(path)
                                    End Using
                                End Sub)
        AddHandler badge.Resize, Sub() round()
        ' Called once now, because the badge may already have its final size and then raise no
        ' Resize.
        round()
        table.Controls.Add(badge, 0, row)
        Dim textColumn As FlowLayoutPanel = Ui.Column(0)
        textColumn.Margin = New Padding(4, 6, 8, 0)
        Dim caption As Label = Ui.Label(key, False)
        caption.Font = Fonts.Strong : caption.Margin = New Padding(0)
        textColumn.Controls.Add(caption)
        Dim hint As Label = Ui.Label(hintKey, True)
        hint.Margin = New Padding(0, 0, 0, 6)
        textColumn.Controls.Add(hint)
        table.Controls.Add(textColumn, 1, row)
        ' 6 px above and below the input; the badge's 10 px top margin lines its centre up with
        ' the input's centre.
        stepper.Margin = New Padding(0, 6, 0, 6)
        table.Controls.Add(stepper, 2, row)
        ' Tips are pinned to the label block and the badge, not to the input.
        For Each part As Control In {caption, hint, badge}
            Loc.BindTip(_tips, part, tipKey)
        Next
        ' The hint is returned so the caller can fit column 1 to the widest wrapped hint.
        Return hint
    End Function

    ''' <summary>A time was typed. A bedtime move is always applied; an evening
    ''' or wake time that can't be set is refused with a note.</summary>
    Private Sub TimeTyped(source As TimeStepper)
        ' Works on local copies of the three times, which the DaylightSchedule calls may adjust,
        ' and writes them back together afterwards.
        If _loading Then Return
        Dim s As AppSettings = AppHost.Settings
        Dim evening As Integer = s.EveningStart
        Dim bedtime As Integer = s.Bedtime
        Dim wake As Integer = s.WakeTime
        ' Any source that is not the bedtime or evening stepper is taken to be the wake stepper.
        If source Is _bedtime Then
            DaylightSchedule.MoveBedtime(evening, bedtime, wake, _bedtime.Minutes)
        ElseIf source Is _evening Then
            If Not DaylightSchedule.TrySetEvening(evening, bedtime, wake, _evening.Minutes) Then
                Ask.Info(FindForm(), "times.eveningRefused")
            End If
        Else
            If Not DaylightSchedule.TrySetWake(evening, bedtime, wake, _wake.Minutes) Then
                Ask.Info(FindForm(), "times.wakeRefused")
            End If
        End If
        ' The values are written back even after a refusal; SyncTimes then reloads the steppers
        ' from settings, so a refused entry snaps back to the stored time.
        s.EveningStart = evening
        s.Bedtime = bedtime
        s.WakeTime = wake
        AppHost.Sunscreen.SettingsChanged()
        ' Uses SaveSettingsSoon, whereas the morning, toggle and reset paths call SaveSettings.
        AppHost.SaveSettingsSoon()
        SyncTimes()
    End Sub

    Private Sub SyncTimes()
        Dim settings As AppSettings = AppHost.Settings
        _loading = True
        _evening.Minutes = settings.EveningStart
        _bedtime.Minutes = settings.Bedtime
        _wake.Minutes = settings.WakeTime
        ' Picks the morning choice closest to the stored minutes; because the test is strict <, a
        ' tie keeps the earlier index. With choices 30, 60, 90 and a stored 45, both 30 and 60 are
        ' 15 away, so index 0 is selected.
        Dim nearest As Integer = 0
        For i As Integer = 0 To DaylightSchedule.MorningChoices.Length - 1
            If Math.Abs(DaylightSchedule.MorningChoices(i) - settings.MorningMinutes) <
               Math.Abs(DaylightSchedule.MorningChoices(nearest) - settings.MorningMinutes) Then nearest = i
        Next
        ' Guards against the combo having fewer items than MorningChoices, such as before its
        ' items are bound.
        If _morning.Items.Count > nearest Then _morning.SelectedIndex = nearest
        _loading = False
        ' The dial draws from the settings, so a repaint is enough to show the new times.
        _dial.Invalidate()
    End Sub

    Private Sub SyncNow()
        Dim sunscreen As SunscreenController = AppHost.Sunscreen
        Dim settings As AppSettings = AppHost.Settings
        _loading = True
        ' Updated only on a real difference, and silently, under _loading, so the Toggled handler
        ' does not call SetOn again.
        If _toggle.IsOn <> sunscreen.IsOn Then _toggle.SetSilently(sunscreen.IsOn)
        _loading = False
        Dim info As PhaseInfo = sunscreen.PhaseNow()
        Dim shade As Tint = sunscreen.TintNow(0)
        _phase.ForeColor = ThemeManager.Current.Ink
        ' Three states: off, paused (showing the resume time in the current culture's short time
        ' format), or running (showing the phase, tint percent and time to the next change).
        If Not sunscreen.IsOn Then
            _phase.Text = Loc.T("status.off")
            _detail.Text = Loc.T("now.offDetail")
        ElseIf sunscreen.IsPaused Then
            _phase.Text = Loc.F("status.pausedUntil", sunscreen.PausedUntil.ToString("t", Loc.Culture))
            _detail.Text = Loc.T("now.pausedDetail")
        Else
            _phase.Text = Loc.F("status.phasePercent", SunscreenController.PhaseName(info.Phase), shade.Percent)
            ' Day counts down to evening, Evening to bedtime, and any other phase to wake.
            Dim nextKey As String = If(info.Phase = DayPhase.Day, "now.nextEvening",
                If(info.Phase = DayPhase.Evening, "now.nextBedtime", "now.nextWake"))
            _detail.Text = Loc.T("now.detail." & info.Phase.ToString().ToLowerInvariant()) & " " &
                           Loc.F(nextKey, DaylightSchedule.FormatDuration(info.MinutesLeft))
        End If
        ' Pause and Resume are never visible together, and neither is shown while the screen is
        ' off.
        _pause.Visible = sunscreen.IsOn AndAlso Not sunscreen.IsPaused
        _resume.Visible = sunscreen.IsOn AndAlso sunscreen.IsPaused
        Dim parked As Boolean = sunscreen.Preview = PreviewKind.Time
        _backToNow.Visible = parked
        ' Park the try-out time at the clock, snapped down to its 15-min step so
        ' it never lands between stops.
        If Not parked AndAlso Not _try.Focused Then
            _loading = True
            ' Floors the minute of day to a 15-minute stop: 14:37 is 877 minutes, 877 / 15 =
            ' 58.47, floored to 58, times 15 gives 870, which is 14:30. Skipped while a time
            ' preview is parked or the slider has focus, so a drag in progress is not overwritten.
            _try.Value = CInt(Math.Floor(DaylightSchedule.MinuteOfDay(DateTime.Now) / 15) * 15)
            _loading = False
        End If
        _dial.Invalidate()
    End Sub

    Private Sub ResetClicked(sender As Object, e As EventArgs)
        ' Nothing is reset unless the user confirms.
        If Not Ask.YesNoWarning(FindForm(), "schedule.resetConfirm") Then Return
        AppHost.Sunscreen.ResetToDefaults()
        AppHost.SaveSettings()
        ' After the controller resets settings, both syncs reload every control from the new
        ' values.
        SyncTimes()
        SyncNow()
    End Sub

    Public Overrides Sub OnActivated()
        MyBase.OnActivated()
        SyncTimes()
        SyncNow()
        ' The timer starts only after a full sync, so the first tick is not the first refresh.
        _refresh.Start()
    End Sub

    Public Overrides Sub OnDeactivated()
        MyBase.OnDeactivated()
        _refresh.Stop()
        ' Leaving the screen ends any try-out preview so it does not outlast the screen.
        AppHost.Sunscreen.EndPreview()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' The timer and tooltip are not child controls, so they are disposed here.
            _refresh.Dispose()
            _tips.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
