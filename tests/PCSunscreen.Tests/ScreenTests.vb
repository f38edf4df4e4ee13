Imports System.Reflection

''' <summary>The schedule screen, its Now card and the colours screen, used as a user would.</summary>
Public Class ScreenTests
    <Fact>
    Public Sub TypedBedtimeMovesTheWholeSchedule()
        Check(Sub()
            Dim s = AppHost.Settings
            s.EveningStart = 1020 : s.Bedtime = 1320 : s.WakeTime = 360
            AppHost.ShowMainWindow("colours")
            Dim main = AppHost.MainWindowIfCreated
            ' Ctrl+1 is sent through the window's own command-key handling, so the shortcut moves
            ' from the colours screen to the schedule screen.
            Dim m = Message.Create(main.Handle, &H100, New IntPtr(Keys.D1), IntPtr.Zero)
            main.GetType().GetMethod("ProcessCmdKey", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(main, {m, Keys.Control Or Keys.D1})
            Dim screen = App.Find(Of ScheduleScreen)(main)
            Assert.True(screen.Visible)
            ' Typing 23 sets bedtime from 1320 to 1380, one hour later, and the asserts below
            ' expect evening (1020 to 1080) and wake (360 to 420) to move by the same 60 minutes.
            TypeTime(App.Find(Of TimeStepper)(screen, Function(t) t.Minutes = 1320), "23")
            Assert.Equal({1080, 1380, 420}, {s.EveningStart, s.Bedtime, s.WakeTime})
            ' A stepper now showing 420 proves the screen refreshed its other steppers, not only
            ' the settings.
            Assert.NotNull(App.Find(Of TimeStepper)(screen, Function(t) t.Minutes = 420))
        End Sub)
    End Sub

    <Fact>
    Public Sub RefusedTimesShowTheirNoteAndKeepTheSchedule()
        Check(Sub()
            Dim s = AppHost.Settings
            s.EveningStart = 1020 : s.Bedtime = 1320 : s.WakeTime = 360
            Dim screen = Show(Of ScheduleScreen)("schedule")
            Dim evening = App.Find(Of TimeStepper)(screen, Function(t) t.Minutes = 1020)
            Dim wake = App.Find(Of TimeStepper)(screen, Function(t) t.Minutes = 360)
            Dim seen As New List(Of String)
            Using AnswerBox("OK", seen)
                ' One digit settles to 02:00, minute 120, which lies between bedtime 1320 and wake
                ' 360, so the evening start is refused and the box is answered OK.
                TypeTime(evening, "2")       ' 02:00 lies in the night
            End Using
            Using AnswerBox("OK", seen)
                TypeTime(wake, "19")         ' 19:00 lies in the evening
            End Using
            ' The notes are collected in the order the boxes appeared, one for each refused time.
            Assert.Equal({Loc.T("times.eveningRefused"), Loc.T("times.wakeRefused")}, seen)
            Assert.Equal({1020, 1320, 360}, {s.EveningStart, s.Bedtime, s.WakeTime})
            ' Both steppers fall back to their old values, not only the settings.
            Assert.Equal({1020, 360}, {evening.Minutes, wake.Minutes})
            ' An evening more than 6 hours before bedtime is shortened without a note.
            TypeTime(evening, "12")
            ' 12:00 is minute 720, which is 600 minutes before bedtime 1320, so it is cut to 1320
            ' - 360 = 960.
            Assert.Equal(960, s.EveningStart)
            ' No box was armed for this entry, so an unchanged count shows that no note was shown
            ' for the shortening.
            Assert.Equal(2, seen.Count)
        End Sub)
    End Sub

    <Fact>
    Public Sub MorningFadePickAndResetAfterConfirming()
        Check(Sub()
            Dim s = AppHost.Settings
            s.MorningMinutes = 60 : s.Bedtime = 1380
            Dim screen = Show(Of ScheduleScreen)("schedule")
            Dim fade = App.Find(Of ThemedComboBox)(screen)
            ' Down moves the fade list one entry, from 60 to 90 minutes.
            App.Poke(fade, "OnKeyDown", New KeyEventArgs(Keys.Down))
            Assert.Equal(90, s.MorningMinutes)
            Dim reset = App.Find(Of ModernButton)(screen, Function(b) b.Text = Loc.T("schedule.reset"))
            Using AnswerBox("No", New List(Of String))
                App.Poke(reset, "OnClick", EventArgs.Empty)
            End Using
            ' Answering No leaves both the fade and the bedtime untouched.
            Assert.Equal({90, 1380}, {s.MorningMinutes, s.Bedtime})
            Using AnswerBox("Yes", New List(Of String))
                App.Poke(reset, "OnClick", EventArgs.Empty)
            End Using
            Assert.Equal({60, 1320}, {s.MorningMinutes, s.Bedtime})
            ' The list follows the reset back to the 60-minute entry at index 2. Down from there
            ' reached 90.
            Assert.Equal(2, fade.SelectedIndex)
        End Sub)
    End Sub

    <Fact>
    Public Sub DraggingTheEveningHandleMovesItAndPreviewsIt()
        Check(Sub()
            Dim s = AppHost.Settings
            s.EveningStart = 1020 : s.Bedtime = 1320 : s.WakeTime = 360
            Dim screen = Show(Of ScheduleScreen)("schedule")
            Dim dial = App.Find(Of DaylightDial)(screen)
            ' Pressing on the point where the dial draws minute 1020 grabs the evening handle.
            App.Poke(dial, "OnMouseDown", Mouse(DialPoint(dial, 1020)))
            App.Poke(dial, "OnMouseMove", Mouse(DialPoint(dial, 1080)))
            Assert.Equal(1080, s.EveningStart)
            Assert.Equal(PreviewKind.Time, AppHost.Sunscreen.Preview)
            ' While the handle is dragged, the tint previews the time the handle has reached.
            Assert.Equal(1080.0, AppHost.Sunscreen.ShownMinute)
            Assert.NotNull(App.Find(Of TimeStepper)(screen, Function(t) t.Minutes = 1080))
            ' Into the night the handle is held back.
            App.Poke(dial, "OnMouseMove", Mouse(DialPoint(dial, 120)))
            Assert.Equal(1080, s.EveningStart)
            App.Poke(dial, "OnMouseUp", Mouse(DialPoint(dial, 120)))
            ' Releasing the mouse ends the preview.
            Assert.Equal(PreviewKind.None, AppHost.Sunscreen.Preview)
        End Sub)
    End Sub

    <Fact>
    Public Sub TryOutSliderPreviewsATimeUntilBackToNow()
        Check(Sub()
            Dim screen = Show(Of ScheduleScreen)("schedule")
            Dim slider = App.Find(Of Slider)(screen)
            Dim back = App.Find(Of ModernButton)(screen, Function(b) b.Text = Loc.T("now.backToNow"))
            Assert.False(back.Visible)
            ' The value is always changed in code, to 60 if it was 0 and to 0 otherwise, so the
            ' next assert checks that a change made in code starts no preview.
            slider.Value = If(slider.Value = 0, 60, 0)
            Assert.Equal(PreviewKind.None, AppHost.Sunscreen.Preview)
            ' Only a user move, here Right, previews the minute the slider now shows, and it
            ' reveals the back-to-now button.
            App.Poke(slider, "OnKeyDown", New KeyEventArgs(Keys.Right))
            Assert.Equal(PreviewKind.Time, AppHost.Sunscreen.Preview)
            Assert.Equal(CDbl(slider.Value), AppHost.Sunscreen.ShownMinute)
            Assert.True(back.Visible)
            App.Poke(back, "OnClick", EventArgs.Empty)
            Assert.Equal(PreviewKind.None, AppHost.Sunscreen.Preview)
            Assert.False(back.Visible)
        End Sub)
    End Sub

    <Fact>
    Public Sub NowCardFollowsOnOffPauseAndTheSchedule()
        Check(Sub()
            ' The evening runs from half an hour ago to an hour and a half from now.
            Dim s = AppHost.Settings, sun = AppHost.Sunscreen
            ' Bedtime lands 90 minutes ahead and wake 480 minutes after bedtime, so now falls
            ' inside the evening.
            Dim m = CInt(Math.Floor(DaylightSchedule.MinuteOfDay(Date.Now)))
            s.EveningStart = DaylightSchedule.Wrap(m - 30)
            s.Bedtime = DaylightSchedule.Wrap(m + 90)
            s.WakeTime = DaylightSchedule.Wrap(m + 570)
            sun.SetOn(True)
            Dim screen = Show(Of ScheduleScreen)("schedule")
            Dim info = sun.PhaseNow()
            Assert.Equal(DayPhase.Evening, info.Phase)
            ' The status line joins the phase name with the current tint percent of the first
            ' screen.
            Assert.True(Shows(screen, Loc.F("status.phasePercent", Loc.T("phase.evening"), sun.TintNow(0).Percent)))
            Assert.True(Shows(screen, Loc.T("now.detail.evening") & " " &
                Loc.F("now.nextBedtime", DaylightSchedule.FormatDuration(info.MinutesLeft))))
            Dim pause = App.Find(Of ModernButton)(screen, Function(b) b.Text = Loc.T("now.pauseHour"))
            Dim resumeButton = App.Find(Of ModernButton)(screen, Function(b) b.Text = Loc.T("now.resume"))
            App.Poke(pause, "OnClick", EventArgs.Empty)
            Assert.True(sun.IsPaused)
            Assert.True(Shows(screen, Loc.T("now.pausedDetail")))
            ' Pausing swaps the buttons: only resume is shown.
            Assert.Equal({False, True}, {pause.Visible, resumeButton.Visible})
            App.Poke(resumeButton, "OnClick", EventArgs.Empty)
            Assert.False(sun.IsPaused)
            Assert.Equal({True, False}, {pause.Visible, resumeButton.Visible})
            Dim toggle = App.Find(Of ToggleSwitch)(screen)
            App.Poke(toggle, "OnClick", EventArgs.Empty)
            Assert.False(sun.IsOn)
            Assert.True(Shows(screen, Loc.T("status.off")))
            ' When the sunscreen is off, neither pause nor resume is shown.
            Assert.Equal({False, False}, {pause.Visible, resumeButton.Visible})
        End Sub)
    End Sub

    <Fact>
    Public Sub PickedSwatchLandsInTheSettings()
        Check(Sub()
            Dim screen = Show(Of ColoursScreen)("colours")
            Dim night = App.Find(Of SwatchPalette)(screen, Function(p) p.Colours Is ColourMath.NightColours)
            ' Swatch size and gap are scaled to the palette's DPI so that the click lands inside a
            ' swatch on any scaling.
            Dim size = Dpi.Px(night, SwatchPalette.Swatch), gap = Dpi.Px(night, SwatchPalette.Gap)
            ' The point is the centre of the third swatch (index 2), past a 2-pixel inset. With a
            ' size of 24 and a gap of 6 it is (74, 14).
            App.Poke(night, "OnMouseClick", Mouse(New Point(2 * (size + gap) + 2 + size \ 2, 2 + size \ 2)))
            Assert.Equal(ColourMath.NightColours(2).ToArgb(), AppHost.Settings.Screens(0).NightColour.ToArgb())
            Assert.Equal(PreviewKind.Night, AppHost.Sunscreen.Preview)
        End Sub)
    End Sub

    <Fact>
    Public Sub StrengthShowAndTintHereAreAppliedAtOnce()
        Check(Sub()
            Dim tint = AppHost.Settings.Screens(0), sun = AppHost.Sunscreen
            Dim screen = Show(Of ColoursScreen)("colours")
            Dim before = tint.DayStrength
            App.Poke(App.Find(Of Slider)(screen), "OnKeyDown", New KeyEventArgs(Keys.Right))
            ' Right on the strength slider raises the day strength by exactly one step and
            ' previews the day tint.
            Assert.Equal(before + 1, tint.DayStrength)
            Assert.Equal(PreviewKind.Day, sun.Preview)
            ' Right on the segmented control moves to the night side, and the preview follows it.
            App.Poke(App.Find(Of SegmentedControl)(screen), "OnKeyDown", New KeyEventArgs(Keys.Right))
            Assert.Equal(PreviewKind.Night, sun.Preview)
            Dim here = App.Find(Of ToggleSwitch)(screen, Function(t) t.Text = Loc.T("screens.showHere"))
            App.Poke(here, "OnClick", EventArgs.Empty)
            Assert.False(tint.Enabled)
            ' Switching Show here off hides every tint window.
            Assert.DoesNotContain(Application.OpenForms.OfType(Of TintWindow)(), Function(w) w.Visible)
            App.Poke(here, "OnClick", EventArgs.Empty)
            Assert.Contains(Application.OpenForms.OfType(Of TintWindow)(), Function(w) w.Visible)
            AppHost.MainWindowIfCreated.ShowScreen("schedule")
            ' Leaving the colours screen ends any preview it started.
            Assert.Equal(PreviewKind.None, sun.Preview)
        End Sub)
    End Sub

    <Fact>
    Public Sub CustomColourIsKeptAndResetAsksFirst()
        Check(Sub()
            Dim s = AppHost.Settings
            Dim screen = Show(Of ColoursScreen)("colours")
            Dim day = App.Find(Of SwatchPalette)(screen, Function(p) p.Colours Is ColourMath.DayColours)
            ' Under Mono the colour dialog is a form of its own: a base colour is clicked, then OK.
            Using App.WhenOpen(Function(x) x.GetType().Name = "DialogForm", Sub(f)
                    App.Poke(App.Find(Of Control)(f, Function(c) c.GetType().Name = "SmallColorControl" AndAlso
                        CType(CallByName(c, "InternalColor", CallType.Get), Color).ToArgb() = Color.Yellow.ToArgb()), "OnClick", EventArgs.Empty)
                    App.Find(Of Button)(f, Function(b) b.Text = "OK").PerformClick()
                End Sub)
                App.Poke(day, "OnKeyDown", New KeyEventArgs(Keys.Enter))
            End Using
            Assert.Equal(Color.Yellow.ToArgb(), s.Screens(0).DayColour.ToArgb())
            Dim reset = App.Find(Of ModernButton)(screen, Function(b) b.Text = Loc.T("colours.reset"))
            Using AnswerBox("No", New List(Of String))
                App.Poke(reset, "OnClick", EventArgs.Empty)
            End Using
            Assert.Equal(Color.Yellow.ToArgb(), s.Screens(0).DayColour.ToArgb())
            Using AnswerBox("Yes", New List(Of String))
                App.Poke(reset, "OnClick", EventArgs.Empty)
            End Using
            Assert.Equal(ColourMath.DefaultDayColour.ToArgb(), s.Screens(0).DayColour.ToArgb())
            ' The palette's selection follows the reset as well as the settings.
            Assert.Equal(ColourMath.DefaultDayColour.ToArgb(), day.SelectedColour.ToArgb())
        End Sub)
    End Sub

    ''' <summary>Runs a test on the UI thread, then hides the window and puts back what it changed.</summary>
    Private Shared Sub Check(test As Action)
        ' These locals carry the snapshot from the first UI-thread call to the restore in Finally.
        Dim s As AppSettings = Nothing, times As Integer() = Nothing, screens As List(Of ScreenTint) = Nothing
        Dim wasOn, same As Boolean, last As String = Nothing
        App.Run(Sub()
            s = AppHost.Settings
            times = {s.EveningStart, s.Bedtime, s.WakeTime, s.MorningMinutes}
            ' The tints are cloned so that changes the test makes to the live list do not reach
            ' the snapshot.
            screens = s.Screens.Select(Function(t) t.Clone()).ToList()
            wasOn = s.IsOn : same = s.SameOnAllScreens : last = s.LastScreen
        End Sub)
        Try
            App.Run(test)
        Finally
            App.Run(Sub()
                ' The window may never have been created, hence the null-conditional Hide.
                AppHost.MainWindowIfCreated?.Hide()
                s.EveningStart = times(0) : s.Bedtime = times(1) : s.WakeTime = times(2) : s.MorningMinutes = times(3)
                s.Screens.Clear() : s.Screens.AddRange(screens)
                s.SameOnAllScreens = same : s.LastScreen = last
                Dim sun = AppHost.Sunscreen
                ' The preview ends and any pause is lifted before the on state is restored. The
                ' restored settings are then saved so later tests start from the same file.
                sun.EndPreview() : sun.Resume() : sun.SetOn(wasOn)
                AppHost.SaveSettings()
            End Sub)
        End Try
    End Sub

    Private Shared Function Show(Of T As ScreenBase)(id As String) As T
        AppHost.ShowMainWindow(id)
        Return App.Find(Of T)(AppHost.MainWindowIfCreated)
    End Function

    Private Shared Function Shows(screen As Control, text As String) As Boolean
        Return App.Find(Of Label)(screen, Function(l) l.Text = text AndAlso l.Visible) IsNot Nothing
    End Function

    ''' <summary>Types digits into a time stepper and settles them with Enter.</summary>
    Private Shared Sub TypeTime(stepper As TimeStepper, digits As String)
        For Each c In digits
            ' Each digit goes in as a typed character. Enter then commits the time, which runs the
            ' screen's checks and notes.
            App.Poke(stepper, "OnKeyPress", New KeyPressEventArgs(c))
        Next
        App.Poke(stepper, "OnKeyDown", New KeyEventArgs(Keys.Enter))
    End Sub

    Private Shared Function Mouse(p As Point) As MouseEventArgs
        Return New MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0)
    End Function

    ''' <summary>Where the dial draws the handle for a minute: midnight at the bottom, clockwise.</summary>
    Private Shared Function DialPoint(dial As DaylightDial, minute As Integer) As Point
        ' The radius leaves a 4-pixel DPI-scaled margin inside the smaller side of the dial and is
        ' then scaled down.
        Dim r = (Math.Min(dial.Width, dial.Height) / 2.0 - Dpi.Px(dial, 4)) * 0.865
        ' Minute 0 gives -π/2, so the point is (cx, cy + r) at the bottom. Minute 360 gives 0, the
        ' left side, and 720 gives the top.
        Dim a = minute / 1440.0 * 2 * Math.PI - Math.PI / 2
        Return New Point(CInt(dial.Width / 2.0 - r * Math.Cos(a)), CInt(dial.Height / 2.0 - r * Math.Sin(a)))
    End Function

    ''' <summary>Answers the next message box with a button and keeps its message.</summary>
    Private Shared Function AnswerBox(button As String, seen As List(Of String)) As Timer
        ' The box is found by type name, its text is read from a non-public field, and the named
        ' button is clicked. A Using block disposes the returned timer at its end.
        Return App.WhenOpen(Function(x) x.GetType().Name = "MessageBoxForm", Sub(box)
                seen.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                App.Find(Of Button)(box, Function(b) b.Text = button).PerformClick()
            End Sub)
    End Function
End Class

Public Class SliderTests
    <Fact>
    Public Sub ValueStaysInRangeAndOnlyUserMovesScroll()
        App.Run(Sub()
            Using slider As New Slider() With {.Minimum = 0, .Maximum = 100, .SmallChange = 5}
                ' ValueChanged and Scroll are counted separately, to tell changes made in code
                ' from user moves.
                Dim changes = 0, scrolls = 0
                AddHandler slider.ValueChanged, Sub() changes += 1
                AddHandler slider.Scroll, Sub() scrolls += 1
                ' 150 is clamped to Maximum 100, which counts as one change.
                slider.Value = 150
                Assert.Equal(100, slider.Value)
                slider.Value = 50
                ' The two code changes, 0 to 100 and 100 to 50, raise ValueChanged twice and
                ' Scroll never.
                Assert.Equal({2, 0}, {changes, scrolls})
                ' Right adds SmallChange 5, giving 55, and is the only move that raises Scroll.
                App.Poke(slider, "OnKeyDown", New KeyEventArgs(Keys.Right))
                Assert.Equal(55, slider.Value)
                Assert.Equal({3, 1}, {changes, scrolls})
            End Using
        End Sub)
    End Sub
End Class
