Imports System.Reflection

' The tint (job 3), a screen's tint area (job 7), the tray (job 13) and the hotkey (job 14), in the running program.
Public Class TintTests
    ''' <summary>
    ''' Reaches private instance and static fields of the program's types.
    ''' </summary>
    Private Const Flags = BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static
    ''' <summary>
    ''' Day and night colours whose halfway blend is the round (100, 50, 150), which the preview
    ''' checks use.
    ''' </summary>
    Private Shared ReadOnly DayC As Color = Color.FromArgb(0, 100, 200)
    Private Shared ReadOnly NightC As Color = Color.FromArgb(200, 0, 100)

    ' Runs a test body on the UI thread with the schedule of NightNow, and puts back what it changed.
    Private Shared Sub InApp(body As Action, Optional tidy As Action = Nothing)
        App.Run(Sub()
            ' Schedule, switches, signature and screens are taken first, so Finally can put them
            ' back after whatever the body changed.
            Dim s = AppHost.Settings, signature = s.ScreenSignature
            Dim times = {s.EveningStart, s.Bedtime, s.WakeTime, s.MorningMinutes}
            Dim onOff = {s.IsOn, s.SameOnAllScreens, s.HotkeysEnabled}
            Dim screens = s.Screens.Select(Function(t) t.Clone()).ToList()
            Try
                NightNow()
                body()
            Finally
                ' tidy runs first, while the state the body left is still in place.
                tidy?.Invoke()
                AppHost.MainWindowIfCreated?.Hide()
                ' Clears any preview or pause the body left, before the old settings are applied.
                AppHost.Sunscreen.EndPreview()
                AppHost.Sunscreen.Resume()
                s.EveningStart = times(0) : s.Bedtime = times(1) : s.WakeTime = times(2) : s.MorningMinutes = times(3)
                s.IsOn = onOff(0) : s.SameOnAllScreens = onOff(1) : s.HotkeysEnabled = onOff(2)
                s.ScreenSignature = signature
                s.Screens = screens
                ' Hotkeys, tint and the settings file are brought in line with the restored
                ' values, since some bodies also save.
                AppHost.ApplyHotkeys()
                AppHost.Sunscreen.SettingsChanged()
                AppHost.SaveSettings()
            End Try
        End Sub)
    End Sub

    ' Own colours, and a schedule set around the clock: now is 60 minutes into a 300-minute night plateau.
    Private Shared Sub NightNow()
        Dim s = AppHost.Settings
        ' The minute is floored to a whole number. For example, at minute 600 evening starts at
        ' 480, bedtime is 540 and wake is 900, so with a 60-minute morning the night plateau runs
        ' from 540 to 840.
        Dim now = CInt(Math.Floor(DaylightSchedule.MinuteOfDay(Date.Now)))
        ' Wrap keeps times inside the day; for example, minute 30 gives an evening start of 1350.
        s.EveningStart = DaylightSchedule.Wrap(now - 120) : s.Bedtime = DaylightSchedule.Wrap(now - 60)
        s.WakeTime = DaylightSchedule.Wrap(now + 300) : s.MorningMinutes = 60
        s.IsOn = True : s.SameOnAllScreens = True
        With s.Screens(0)
            .DayColour = DayC : .DayStrength = 10 : .NightColour = NightC : .NightStrength = 30
        End With
        AppHost.Sunscreen.SettingsChanged()
    End Sub

    Private Shared Function Shown() As TintWindow
        ' Returns Nothing when no tint window is visible; more than one visible window fails.
        Return Application.OpenForms.OfType(Of TintWindow)().SingleOrDefault(Function(w) w.Visible)
    End Function

    Private Shared Sub AssertShown(colour As Color, strength As Double)
        Dim w = Shown()
        Assert.NotNull(w)
        Assert.Equal(colour.ToArgb(), w.BackColor.ToArgb())
        Assert.Equal(strength, CDbl(GetType(TintWindow).GetField("_opacityPercent", Flags).GetValue(w)), 6)
    End Sub

    Private Shared Sub AssertPausedFor(minutes As Double)
        Assert.True(AppHost.Sunscreen.IsPaused)
        ' Up to 1.1 minutes short is allowed because NightNow floors the minute, so a pause to the
        ' wake time can end nearly a minute sooner than asked.
        Assert.InRange((AppHost.Sunscreen.PausedUntil - Date.Now).TotalMinutes, minutes - 1.1, minutes + 0.1)
    End Sub

    Private Shared Sub Press(w As Form, key As Keys)
        ' Sends a key-down message through PreProcessMessage, the path by which a form sees keys
        ' such as Enter and Escape.
        w.PreProcessMessage(Message.Create(w.Handle, &H100, New IntPtr(key), IntPtr.Zero))
    End Sub

    Private Shared Sub Click(parent As Control, textKey As String)
        App.Poke(App.Find(Of ModernButton)(parent, Function(b) b.Text = Loc.T(textKey)), "OnClick", EventArgs.Empty)
    End Sub

    Private Shared Function Field(owner As Object, name As String) As Object
        Return owner.GetType().GetField(name, Flags).GetValue(owner)
    End Function

    Private Shared Function Saved() As AppSettings
        ' Reads the file rather than memory, so a passing check proves a save happened.
        Return SettingsJson.Read(Of AppSettings)(IO.File.ReadAllText(AppSettings.SettingsFile))
    End Function

    ' Right-clicks the tray icon, which opens its menu.
    Private Shared Function OpenMenu() As ContextMenuStrip
        ' A right-button mouse up on the tray icon opens the menu, which is then read from the
        ' tray's own field.
        App.Poke(CType(Field(AppHost.Tray, "_icon"), NotifyIcon), "OnMouseUp", New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
        Return CType(Field(AppHost.Tray, "_menu"), ContextMenuStrip)
    End Function

    Private Shared Function Item(menu As ContextMenuStrip, textKey As String) As ToolStripMenuItem
        Dim text = Loc.T(textKey)
        ' Also matches an item whose text continues after a space beyond the label.
        Return menu.Items.OfType(Of ToolStripMenuItem)().FirstOrDefault(Function(i) i.Text = text OrElse i.Text.StartsWith(text & " "))
    End Function

    <Fact>
    Public Sub TheTintShowsTheScheduledColourUnlessOffOrPaused()
        InApp(Sub()
            AssertShown(NightC, 30)
            Assert.Equal(Screen.PrimaryScreen.Bounds, Shown().Bounds)
            ' Switching off hides the tint; switching on again shows the same night tint.
            AppHost.Sunscreen.SetOn(False)
            Assert.Null(Shown())
            AppHost.Sunscreen.SetOn(True)
            AssertShown(NightC, 30)
            AppHost.Sunscreen.Pause(15)
            Assert.Null(Shown())
            AssertPausedFor(15)
            AppHost.Sunscreen.Resume()
            AssertShown(NightC, 30)
        End Sub)
    End Sub

    <Fact>
    Public Sub PreviewsPausesAndResetFollowTheirRules()
        InApp(Sub()
            Dim sunscreen = AppHost.Sunscreen
            Dim s = AppHost.Settings
            sunscreen.SetOn(False)
            ' Previews show while off: the fixed colours, or the tint at the previewed minute.
            sunscreen.SetPreview(PreviewKind.Day)
            ' While off, the day and night previews still show their fixed colours and strengths.
            AssertShown(DayC, 10)
            sunscreen.SetPreview(PreviewKind.Night)
            AssertShown(NightC, 30)
            ' Evening runs 60 minutes from EveningStart to Bedtime, so +30 is halfway: colour
            ' (100, 50, 150) and strength (10 + 30) / 2 = 20.
            sunscreen.SetPreview(PreviewKind.Time, s.EveningStart + 30)
            AssertShown(Color.FromArgb(100, 50, 150), 20)
            ' Morning is the last 60 minutes before wake, so wake − 15 is 45 minutes in, 0.75 of
            ' the way back to day: red 200 − 0.75 × 200 = 50 and strength 30 − 0.75 × 20 = 15.
            sunscreen.SetPreview(PreviewKind.Time, s.WakeTime - 15)
            AssertShown(Color.FromArgb(50, 75, 175), 15)
            sunscreen.EndPreview()
            Assert.Null(Shown())
            sunscreen.SetOn(True)
            ' Until morning lasts to the wake time; toggling while paused resumes; switching on ends a pause.
            sunscreen.PauseUntilMorning()
            ' NightNow puts wake 300 minutes after now, hence a 300-minute pause.
            AssertPausedFor(300)
            sunscreen.Toggle()
            Assert.True(sunscreen.IsOn AndAlso Not sunscreen.IsPaused)
            sunscreen.Pause(60)
            sunscreen.SetOn(True)
            Assert.False(sunscreen.IsPaused)
            s.Screens(0).Bounds = New Rectangle(10, 10, 300, 200)
            sunscreen.ResetToDefaults()
            ' Reset gives evening 1020, bedtime 1320, wake 360 and a 60-minute morning, along with
            ' the default night colour and an empty area.
            Assert.Equal({1020, 1320, 360, 60}, {s.EveningStart, s.Bedtime, s.WakeTime, s.MorningMinutes})
            Assert.Equal(ColourMath.DefaultNightColour.ToArgb(), s.Screens(0).NightColour.ToArgb())
            Assert.True(s.Screens(0).Bounds.IsEmpty)
        End Sub)
    End Sub

    <Fact>
    Public Sub AnAreaAdjustedFromTheColoursScreenIsKept()
        InApp(Sub()
            AppHost.ShowMainWindow("colours")
            Click(AppHost.MainWindowIfCreated, "screens.adjust")
            ' In adjust mode the tint window is sizable, so its area can be dragged.
            Dim w = Application.OpenForms.OfType(Of TintWindow)().Single(Function(x) x.IsAdjusting)
            Assert.Equal(FormBorderStyle.Sizable, w.FormBorderStyle)
            Dim area As New Rectangle(100, 80, 500, 300)
            w.Bounds = area
            ' Done keeps the dragged area in the window, in the settings and in the saved file.
            Click(w, "adjust.done")
            Assert.False(AppHost.Sunscreen.IsAdjusting)
            Assert.Equal(FormBorderStyle.None, w.FormBorderStyle)
            Assert.Equal(area, w.Bounds)
            Assert.Equal(area, AppHost.Settings.Screens(0).Bounds)
            Assert.Equal(area, Saved().Screens(0).Bounds)
        End Sub)
    End Sub

    <Fact>
    Public Sub CancelAndEscapeRestoreTheAreaWholeScreenIsStoredEmpty()
        InApp(Sub()
            Dim sunscreen = AppHost.Sunscreen
            Dim s = AppHost.Settings
            Dim area As New Rectangle(50, 50, 400, 300)
            s.Screens(0).Bounds = area
            sunscreen.SettingsChanged()
            Dim w = Shown()
            Assert.Equal(area, w.Bounds)
            ' Cancel and Escape are each tried on the same window, each after a fresh BeginAdjust.
            Dim finishes As Action() = {Sub() Click(w, "common.cancel"), Sub() Press(w, Keys.Escape)}
            For Each finish In finishes
                sunscreen.BeginAdjust(0)
                ' The area is moved during the adjust; finishing must put back the stored area.
                w.Bounds = New Rectangle(200, 200, 300, 200)
                finish()
                Assert.False(w.IsAdjusting)
                Assert.Equal(area, w.Bounds)
                Assert.Equal(area, s.Screens(0).Bounds)
            Next
            sunscreen.BeginAdjust(0)
            ' Whole screen, confirmed with Enter, stores an empty area and sizes the window to the
            ' primary screen.
            Click(w, "adjust.wholeScreen")
            Press(w, Keys.Enter)
            Assert.False(w.IsAdjusting)
            Assert.True(s.Screens(0).Bounds.IsEmpty)
            Assert.Equal(Screen.PrimaryScreen.Bounds, w.Bounds)
            s.Screens(0).Bounds = area
            sunscreen.SettingsChanged()
            sunscreen.CoverWholeScreen(0)
            Assert.True(s.Screens(0).Bounds.IsEmpty)
            Assert.Equal(Screen.PrimaryScreen.Bounds, w.Bounds)
        End Sub)
    End Sub

    <Fact>
    Public Sub TheTrayMenuOffersWhatFitsTheState()
        ' Declared outside so tidy can close a menu left open when an assertion fails.
        Dim menu As ContextMenuStrip = Nothing
        InApp(Sub()
            Dim sunscreen = AppHost.Sunscreen
            menu = OpenMenu()
            Assert.True(menu.Visible)
            Assert.Null(Item(menu, "tray.resume"))
            ' The Pause submenu item is found by its formatted 30-minute duration.
            Item(menu, "tray.pause").DropDownItems.OfType(Of ToolStripMenuItem)().
                Single(Function(i) i.Text = DaylightSchedule.FormatDuration(30)).PerformClick()
            AssertPausedFor(30)
            menu.Close()
            menu = OpenMenu()
            Assert.Null(Item(menu, "tray.pause"))
            Item(menu, "tray.resume").PerformClick()
            Assert.False(sunscreen.IsPaused)
            menu.Close()
            menu = OpenMenu()
            Item(menu, "tray.on").PerformClick()
            Assert.False(sunscreen.IsOn)
            menu.Close()
            menu = OpenMenu()
            ' While off, the item is unchecked and neither Pause nor Resume is offered.
            Assert.False(Item(menu, "tray.on").Checked)
            Assert.Null(Item(menu, "tray.pause"))
            Assert.Null(Item(menu, "tray.resume"))
            Item(menu, "tray.schedule").PerformClick()
            Assert.True(App.Find(Of ScheduleScreen)(AppHost.MainWindowIfCreated).Visible)
        End Sub, Sub() menu?.Close())
    End Sub

    <Fact>
    Public Sub ABalloonClickRunsItsActionAndTheIconDotTakesTheTintColour()
        Dim icon As NotifyIcon = Nothing
        InApp(Sub()
            icon = CType(Field(AppHost.Tray, "_icon"), NotifyIcon)
            ' Balloon windows are found by type name and clicked with the left button.
            Dim clickBalloon = Sub() App.Poke(Application.OpenForms.Cast(Of Form)().Single(Function(f) f.GetType().Name = "BalloonWindow"),
                                              "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
            ' Samples the icon's pixel three quarters across and down, for example (12, 12) of a
            ' 16-pixel icon.
            Dim dot = Function()
                          Using bmp = icon.Icon.ToBitmap()
                              Return bmp.GetPixel(bmp.Width * 3 \ 4, bmp.Height * 3 \ 4).ToArgb()
                          End Using
                      End Function
            Dim ran = 0
            ' The action counts clicks; one click must run it exactly once.
            AppHost.Tray.ShowTip("a", Sub() ran += 1)
            clickBalloon()
            Assert.Equal(1, ran)
            ' A balloon without an action shows the window.
            AppHost.Tray.ShowTip("b")
            clickBalloon()
            ' The second balloon's click leaves the count at 1.
            Assert.Equal(1, ran)
            Assert.True(AppHost.MainWindowIfCreated.Visible)
            ' With the tint on, the dot has the night colour; switched off, it turns grey (150,
            ' 150, 150).
            Assert.Equal(NightC.ToArgb(), dot())
            AppHost.Sunscreen.SetOn(False)
            Assert.Equal(Color.FromArgb(150, 150, 150).ToArgb(), dot())
        End Sub, Sub()
                     ' Mono lets go of its balloon, which it would close again while finalising at the end of the run.
                     icon.Visible = False
                     icon.Visible = True
                 End Sub)
    End Sub

    <Fact>
    Public Sub TheHotkeyTogglesAndSaves()
        InApp(Sub()
            ' A private static field; the &H312 messages sent to it carry the hotkey id as wParam.
            Dim hotkeys = GetType(AppHost).GetField("_hotkeys", Flags).GetValue(Nothing)
            ' Id 1 toggles the tint off, hides it and saves that state.
            App.Send(hotkeys, &H312, 1)
            Assert.False(AppHost.Sunscreen.IsOn)
            Assert.Null(Shown())
            Assert.False(Saved().IsOn)
            ' Id 2 does not switch it back on.
            App.Send(hotkeys, &H312, 2)
            Assert.False(AppHost.Sunscreen.IsOn)
            ' Id 1 again toggles it on and saves.
            App.Send(hotkeys, &H312, 1)
            Assert.True(AppHost.Sunscreen.IsOn)
            Assert.True(Saved().IsOn)
        End Sub)
    End Sub

    <Fact>
    Public Sub TheHotkeysSettingReleasesAndRetakesTheKeys()
        ' Another window asks for Ctrl+Alt+S: it gets the keys only while the program does not hold them.
        Dim other As New IntPtr(&H7FFF0101)
        InApp(Sub()
            ' RegisterHotKey with modifiers &H3, key S and id 9 is refused while the program holds
            ' those keys.
            Assert.False(NativeMethods.RegisterHotKey(other, 9, &H3, Keys.S))
            AppHost.Settings.HotkeysEnabled = False
            AppHost.ApplyHotkeys()
            Assert.True(NativeMethods.RegisterHotKey(other, 9, &H3, Keys.S))
            NativeMethods.UnregisterHotKey(other, 9)
            AppHost.Settings.HotkeysEnabled = True
            AppHost.ApplyHotkeys()
            Assert.False(NativeMethods.RegisterHotKey(other, 9, &H3, Keys.S))
        End Sub, Sub() NativeMethods.UnregisterHotKey(other, 9))
    End Sub
End Class

' The schedule's rules (job 3), pure functions of the minute of the day.
Public Class TintScheduleTests
    ''' <summary>
    ''' The defaults are evening 1020, bedtime 1320, wake 360 and a 60-minute morning. MinutesLeft
    ''' counts to whichever of evening, bedtime or wake comes next.
    ''' </summary>
    Private Shared Sub AssertPhase(minute As Double, phase As DayPhase, fraction As Double, left As Integer, Optional e% = 1020, Optional b% = 1320, Optional w% = 360, Optional morning% = 60)
        Dim info = DaylightSchedule.PhaseAt(minute, e, b, w, morning)
        Assert.Equal(phase, info.Phase)
        Assert.Equal(fraction, info.Fraction, 6)
        Assert.Equal(left, info.MinutesLeft)
    End Sub

    <Fact>
    Public Sub PhasesRunEveningNightMorningDayAcrossMidnight()
        ' Day runs from 360 to 1020, 660 minutes: 600 is 240 in, with 420 left until evening.
        AssertPhase(600, DayPhase.Day, 240 / 660, 420)
        ' Evening runs from 1020 to 1320, so 1170 is halfway, with 150 left to bedtime.
        AssertPhase(1170, DayPhase.Evening, 0.5, 150)
        ' Night runs from 1320 to 300 (wake minus morning), 420 minutes across midnight. 1400 is
        ' 80 in, yet 400 are left because the count runs to wake at 360.
        AssertPhase(1400, DayPhase.Night, 80 / 420, 400)
        AssertPhase(100, DayPhase.Night, 220 / 420, 260)
        AssertPhase(330, DayPhase.Morning, 0.5, 30)
        AssertPhase(360, DayPhase.Day, 0, 660)
        ' Without a morning, night runs 480 minutes up to 360, so 330 is 450 in.
        AssertPhase(330, DayPhase.Night, 450 / 480, 30, morning:=0)
        ' An evening that runs past midnight.
        AssertPhase(1410, DayPhase.Evening, 0.25, 90, 1380, 60, 480)
        ' Evening from 1380 to 60 is 120 minutes: 1410 is 30 in (0.25) and 30 is 90 in (0.75).
        AssertPhase(30, DayPhase.Evening, 0.75, 30, 1380, 60, 480)
        ' Night from 60 to 420 (wake 480 minus 60) is 360 minutes; 70 is 10 in, with 410 left to
        ' wake.
        AssertPhase(70, DayPhase.Night, 10 / 360, 410, 1380, 60, 480)
    End Sub

    <Fact>
    Public Sub TheTintBlendsThroughTheEveningAndFadesInTheMorning()
        Dim colours As New ScreenTint With {.DayColour = Color.FromArgb(0, 100, 200), .DayStrength = 10, .NightColour = Color.FromArgb(200, 0, 100), .NightStrength = 30}
        Dim check = Sub(minute As Double, morning As Integer, r As Integer, g As Integer, bl As Integer, strength As Double)
                        Dim t = DaylightSchedule.TintAt(minute, 1020, 1320, 360, morning, colours)
                        Assert.Equal(Color.FromArgb(r, g, bl).ToArgb(), t.Colour.ToArgb())
                        Assert.Equal(strength, t.Strength, 6)
                    End Sub
        ' Day colours at 600, the halfway blend at 1170 and night colours at 1400.
        check(600, 60, 0, 100, 200, 10)
        check(1170, 60, 100, 50, 150, 20)
        check(1400, 60, 200, 0, 100, 30)
        ' 345 is 45 of the 60 morning minutes, 0.75 of the way back to day; with no morning it is
        ' still night.
        check(345, 60, 50, 75, 175, 15)
        check(345, 0, 200, 0, 100, 30)
    End Sub

    <Fact>
    Public Sub TimeChangesAreRefusedOrCappedByTheRules()
        Dim e = 1020, b = 1320, w = 360
        Assert.False(DaylightSchedule.TrySetEvening(e, b, w, 100))
        Assert.Equal(1020, e)
        ' 600 is accepted but moved to 960, 360 minutes before bedtime.
        Assert.True(DaylightSchedule.TrySetEvening(e, b, w, 600))
        Assert.Equal(960, e)
        Assert.True(DaylightSchedule.TrySetEvening(e, b, w, 1200))
        Assert.Equal(1200, e)
        e = 1020
        ' 1100 is refused, 720 is accepted but moved to 600, and 420 is taken as given.
        Assert.False(DaylightSchedule.TrySetWake(e, b, w, 1100))
        Assert.Equal(360, w)
        Assert.True(DaylightSchedule.TrySetWake(e, b, w, 720))
        Assert.Equal(600, w)
        Assert.True(DaylightSchedule.TrySetWake(e, b, w, 420))
        Assert.Equal(420, w)
        w = 360
        ' Moving bedtime from 1320 to 60 is +180 after wrapping, and evening and wake move with
        ' it, to 1200 and 540.
        DaylightSchedule.MoveBedtime(e, b, w, 60)
        Assert.Equal({1200, 60, 540}, {e, b, w})
        e = 600 : b = 1320 : w = 360
        ' Evening 600 is raised to 960, 360 minutes before bedtime.
        DaylightSchedule.Normalise(e, b, w)
        Assert.Equal({960, 1320, 360}, {e, b, w})
        ' An evening below zero wraps to 1020, and wake 900 is moved to 600, the same bound
        ' TrySetWake gave.
        e = 1020 - 1440 : w = 900
        DaylightSchedule.Normalise(e, b, w)
        Assert.Equal({1020, 1320, 600}, {e, b, w})
    End Sub
End Class
