Imports System.Reflection

''' <summary>The main window's shell: settings and help screens, top bar, nav rail, the window.</summary>
Public Class ShellTests
    Private Const WM_CLOSE As Integer = &H10

    ' Job 8
    <Fact>
    Public Sub ClickingDarkInTheSettingsThemeSegmentSwitchesAndSavesTheTheme()
        Dim f = Open("settings")
        Try
            App.Run(Sub()
                        Dim seg = App.Find(Of SegmentedControl)(App.Find(Of SettingsScreen)(f))
                        ' The middle of the three segments is Dark.
                        App.Poke(seg, "OnMouseClick", Mouse(seg.Width \ 2, seg.Height \ 2))
                        Assert.Equal(ThemeMode.Dark, ThemeManager.Mode)
                        ' TryLoad reads the settings file back, so the check covers the saved
                        ' theme, not only the live one.
                        Assert.Equal(ThemeMode.Dark, AppSettings.TryLoad().Theme)
                        ' The nav rail repaints with the new theme's background.
                        Assert.Equal(ThemeManager.Current.NavBack, f.Controls.OfType(Of NavRail)().Single().BackColor)
                    End Sub)
        Finally
            App.Run(Sub() ChangeTheme(ThemeMode.Light))
            Done()
        End Try
    End Sub

    ' Job 8: each toggle writes its own setting, start with Windows the Run value in Mono's registry;
    ' the screen shows what changed elsewhere, and its language picker switches the language.
    <Fact>
    Public Sub EachSettingsControlWritesItsOwnSettingAndFollowsChangesMadeElsewhere()
        Dim f = Open("settings")
        Dim language = App.Run(Function() AppHost.Settings.Language)
        Try
            App.Run(Sub()
                        Dim screen = App.Find(Of SettingsScreen)(f)
                        ' Each entry pairs a toggle's text key with a reader of the stored setting
                        ' it writes.
                        Dim toggles = New(Key As String, Stored As Func(Of Boolean))() {
                            ("settings.startMinimised", Function() AppSettings.TryLoad().StartMinimised),
                            ("settings.closeToTray", Function() AppSettings.TryLoad().CloseToTray),
                            ("settings.hotkeys", Function() AppSettings.TryLoad().HotkeysEnabled),
                            ("update.checkAutomatically", Function() AppSettings.TryLoad().UpdateCheckAtStart)}
                        For Each t In toggles
                            Dim was = t.Stored()
                            Assert.Equal(was, Toggle(screen, t.Key).IsOn)
                            ' Each click must flip the stored value, and the second click restores
                            ' it, so the loop leaves every setting as it found it.
                            App.Poke(Toggle(screen, t.Key), "OnClick", EventArgs.Empty)
                            Assert.Equal(Not was, t.Stored())
                            App.Poke(Toggle(screen, t.Key), "OnClick", EventArgs.Empty)
                            Assert.Equal(was, t.Stored())
                        Next
                        ' The test runner has no entry assembly for the Run value to name, so the value
                        ' is put there as switching on does, and the toggle switches it off.
                        Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Run").SetValue("PC Sunscreen", "x /tray")
                        f.ShowScreen("help")
                        ' Leaving the settings screen and coming back makes it read the registry
                        ' again.
                        f.ShowScreen("settings")
                        Assert.True(Toggle(screen, "settings.startWithWindows").IsOn)
                        App.Poke(Toggle(screen, "settings.startWithWindows"), "OnClick", EventArgs.Empty)
                        Assert.False(StartWithWindows.Enabled)

                        ChangeTheme(ThemeMode.Blue)
                        ' The theme set outside the screen is shown by the segment whose index
                        ' equals the enum value.
                        Assert.Equal(CInt(ThemeMode.Blue), App.Find(Of SegmentedControl)(screen).SelectedIndex)
                        Dim picker = App.Find(Of ThemedComboBox)(screen)
                        ' The picker's index equals the language's enum value.
                        picker.SelectedIndex = CInt(AppLanguage.Italian)
                        Assert.Equal(AppLanguage.Italian, Loc.Language)
                        Assert.Equal(AppLanguage.Italian, AppSettings.TryLoad().UiLanguage)
                        AppHost.ChangeLanguage(AppLanguage.Spanish)
                        ' A language change made elsewhere moves the picker.
                        Assert.Equal(CInt(AppLanguage.Spanish), picker.SelectedIndex)
                    End Sub)
        Finally
            App.Run(Sub()
                        StartWithWindows.Enabled = False
                        ChangeTheme(ThemeMode.Light)
                        AppHost.Settings.Language = language
                        ' The saved language is put back, and the UI language is then reapplied
                        ' from the settings.
                        Loc.SetLanguage(AppHost.Settings.UiLanguage)
                    End Sub)
            Done()
        End Try
    End Sub

    ' Job 9
    <Fact>
    Public Sub F1OpensHelpWhoseLinksOpenTheUpdateDialogAndTheFolders()
        Dim f = Open("schedule")
        Try
            App.Run(Sub()
                        Key(f, Keys.F1)
                        Dim help = App.Find(Of HelpScreen)(f)
                        Assert.True(help.Visible)
                        ' The help screen shows the product name followed by the running version
                        ' number.
                        Assert.NotNull(App.Find(Of Label)(help, Function(l) l.Text = "PC Sunscreen " & AppHost.VersionNumber))
                        Assert.NotNull(App.Find(Of Label)(help, Function(l) l.Text = Loc.T("help.hotkeys")))
                    End Sub)
            ' Here no program opens folders, so AppHost.OpenUrl tells which one it could not open.
            Dim links = {("help.checkUpdates", "UpdateDialog"), ("help.settingsFolder", Loc.F("common.couldNotOpen", AppSettings.SettingsFolder)),
                         ("help.logs", Loc.F("common.couldNotOpen", Log.Folder))}
            For Each link In links
                ' Each link is clicked with a handler armed for the modal it opens, since the
                ' modal's loop runs inside the click.
                Dim seen = App.Run(Function()
                                       Dim text As String = Nothing
                                       App.WhenOpen(Function(x) x.Modal, Sub(d)
                                                  ' A message box yields its text. A dialog with no
                                                  ' such field leaves GetField as Nothing, so ?. skips
                                                  ' the read and the form's type name is used instead.
                                                  text = If(TryCast(d.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(d), String), d.GetType().Name)
                                                  d.Close()
                                              End Sub)
                                       App.Poke(App.Find(Of ModernButton)(f, Function(b) b.Text = Loc.T(link.Item1)), "OnClick", EventArgs.Empty)
                                       Return text
                                   End Function)
                ' Only the start is compared, which is enough to tell the expected box or dialog.
                Assert.StartsWith(link.Item2, seen)
            Next
        Finally
            Done()
        End Try
    End Sub

    ' Job 10 (its language picker: LocTests)
    <Fact>
    Public Sub StatusChipTogglesOnLeftClickOpensTheScheduleOnRightClickAndHideHidesTheWindow()
        Dim f = Open("help")
        Try
            App.Run(Sub()
                        Dim chip = App.Find(Of StatusChip)(f)
                        Dim was = AppHost.Sunscreen.IsOn
                        App.Poke(chip, "OnMouseClick", Mouse(5, 5))
                        ' A left click flips the on state and saves it.
                        Assert.Equal(Not was, AppSettings.TryLoad().IsOn)
                        ' The chip's text follows the new state.
                        Assert.Equal(AppHost.Sunscreen.StatusText(), chip.Text)
                        App.Poke(chip, "OnMouseClick", Mouse(5, 5))
                        Assert.Equal(was, AppSettings.TryLoad().IsOn)
                        ' A right click opens the schedule screen instead of toggling.
                        App.Poke(chip, "OnMouseClick", Mouse(5, 5, MouseButtons.Right))
                        Assert.True(App.Find(Of ScheduleScreen)(f).Visible)
                        App.Poke(App.Find(Of ModernButton)(f, Function(b) b.Text = Loc.T("top.hide")), "OnClick", EventArgs.Empty)
                        Assert.False(f.Visible)
                    End Sub)
        Finally
            Done()
        End Try
    End Sub

    ' Job 10: the theme menu ticks the current theme, and an item switches and saves the theme.
    <Fact>
    Public Sub TheTopBarThemeMenuTicksTheCurrentThemeAndSwitchesIt()
        Dim f = Open("schedule")
        Try
            App.Run(Sub()
                        Dim bar = f.Controls.OfType(Of TopBar)().Single()
                        ' Dark is set first, so the tick checked below has a known place.
                        ChangeTheme(ThemeMode.Dark)
                        App.Poke(App.Find(Of ModernButton)(bar, Function(b) b.IconOnly), "OnClick", EventArgs.Empty)
                        ' The menu is read from the bar's non-public field, because opening it
                        ' leaves no other handle on it.
                        Dim menu = CType(GetType(TopBar).GetField("_themeMenu", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(bar), ContextMenuStrip)
                        Dim items = menu.Items.Cast(Of ToolStripMenuItem)().ToList()
                        Assert.Equal({"Light", "Dark", "Blue"}, items.Select(Function(i) i.Text))
                        ' Only the current theme is ticked.
                        Assert.Equal({False, True, False}, items.Select(Function(i) i.Checked))
                        items(2).PerformClick()
                        menu.Close()
                        Assert.Equal(ThemeMode.Blue, ThemeManager.Mode)
                        Assert.Equal(ThemeMode.Blue, AppSettings.TryLoad().Theme)
                    End Sub)
        Finally
            App.Run(Sub() ChangeTheme(ThemeMode.Light))
            Done()
        End Try
    End Sub

    ' Job 11
    <Fact>
    Public Sub NavRailSwitchesScreensAndANewWindowKeepsItCollapsed()
        Dim f = Open("schedule")
        Try
            App.Run(Sub()
                        Dim nav = f.Controls.OfType(Of NavRail)().Single()
                        ' Item bounds are only known after layout, which Refresh triggers.
                        nav.Refresh() ' lays the items out, as painting does
                        Dim r = nav.Item("colours").Bounds
                        ' The click lands 5 pixels inside the colours item, at half its height.
                        App.Poke(nav, "OnMouseClick", Mouse(r.X + 5, r.Y + r.Height \ 2))
                        Assert.True(App.Find(Of ColoursScreen)(f).Visible)
                        ' This point near the foot of the rail is where the collapse control is
                        ' hit, and the result is saved.
                        App.Poke(nav, "OnMouseClick", Mouse(30, nav.Height - 26))
                        Assert.True(AppSettings.TryLoad().NavCollapsed)
                        ' The new window reads the saved collapsed state.
                        Dim again = Reopen(f).Controls.OfType(Of NavRail)().Single()
                        Assert.True(again.Collapsed)
                        App.Poke(again, "OnMouseClick", Mouse(30, again.Height - 26))
                        Assert.False(AppSettings.TryLoad().NavCollapsed)
                    End Sub)
        Finally
            ' Only the setting is reset here. Done then saves it.
            App.Run(Sub() AppHost.Settings.NavCollapsed = False)
            Done()
        End Try
    End Sub

    ' Job 12
    <Fact>
    Public Sub EscHidesTheWindowToTheTrayAndTheNextWindowOpensInItsPlace()
        Dim place As New Rectangle(120, 60, 960, 680)
        Dim f = Open("schedule")
        Dim saved = App.Run(Function() AppHost.Settings.WindowBounds)
        Try
            App.Run(Sub()
                        f.Bounds = place
                        Key(f, Keys.Escape)
                        Assert.False(f.Visible)
                        ' Hiding with Esc saves the window's bounds.
                        Assert.Equal(place, AppSettings.TryLoad().WindowBounds)
                        Assert.Equal(place, Reopen(f).Bounds)
                    End Sub)
        Finally
            App.Run(Sub() AppHost.Settings.WindowBounds = saved)
            Done()
        End Try
    End Sub

    ' Job 12: closing the window hides it with CloseToTray, and ends the program without.
    <Fact>
    Public Sub ClosingTheWindowHidesItWithCloseToTrayAndEndsTheProgramWithout()
        Dim f = Open("schedule")
        Try
            App.Run(Sub()
                        ' With CloseToTray on, closing only hides the window and keeps it alive.
                        App.Send(f, WM_CLOSE, 0)
                        Assert.False(f.Visible)
                        Assert.False(f.IsDisposed)
                        AppHost.Settings.CloseToTray = False
                        AppHost.ShowMainWindow("")
                        App.Send(f, WM_CLOSE, 0)
                    End Sub)
            ' Without CloseToTray, the second close must end the program within the given wait.
            Assert.True(App.Ended(15000))
        Finally
            ' Starts the program again where it ended.
            App.Run(Sub()
                        ' CloseToTray is switched back on and saved.
                        AppHost.Settings.CloseToTray = True
                        AppHost.SaveSettings()
                    End Sub)
            Done()
        End Try
    End Sub

    ''' <summary>
    ''' Holds the user's TrayTipShown value from Open until Done puts it back.
    ''' </summary>
    Private Shared _tipShown As Boolean

    ''' <summary>Opens the window. Hiding it then shows no balloon: one still up when the test run
    ''' ends makes Mono's finaliser of the tray icon throw and the run fail.</summary>
    Private Shared Function Open(screen As String) As MainForm
        App.Run(Sub()
                    _tipShown = AppHost.Settings.TrayTipShown
                    ' Marking the tip as already shown keeps the tray balloon from appearing when
                    ' the window hides.
                    AppHost.Settings.TrayTipShown = True
                    AppHost.ShowMainWindow(screen)
                End Sub)
        ' Messages are pumped for a while so the window finishes showing before the test uses it.
        App.Pump(300)
        Return App.Run(Function() AppHost.MainWindowIfCreated)
    End Function

    ''' <summary>Closes the window for good, as at exit, and opens a new one as the next start does.</summary>
    Private Shared Function Reopen(f As MainForm) As MainForm
        ' Quitting makes Close end the window instead of hiding it to the tray.
        f.Quitting = True
        f.Close()
        AppHost.ShowMainWindow("")
        Return AppHost.MainWindowIfCreated
    End Function

    Private Shared Sub Done()
        App.Run(Sub()
                    ' Done runs in every test's Finally. It hides the window, restores the tip
                    ' flag and saves.
                    AppHost.MainWindowIfCreated?.Hide()
                    AppHost.Settings.TrayTipShown = _tipShown
                    AppHost.SaveSettings()
                End Sub)
    End Sub

    Private Shared Function Toggle(screen As SettingsScreen, key As String) As ToggleSwitch
        Return App.Find(Of ToggleSwitch)(screen, Function(x) x.Text = Loc.T(key))
    End Function

    ''' <summary>
    ''' The theme is saved before it is applied, so the stored and live themes agree.
    ''' </summary>
    Private Shared Sub ChangeTheme(mode As ThemeMode)
        AppHost.Settings.Theme = mode
        AppHost.SaveSettings()
        ThemeManager.SetMode(mode)
    End Sub

    Private Shared Function Mouse(x As Integer, y As Integer, Optional button As MouseButtons = MouseButtons.Left) As MouseEventArgs
        Return New MouseEventArgs(button, 1, x, y, 0)
    End Function

    ''' <summary>A key as the window's command key handling receives it.</summary>
    Private Shared Sub Key(f As Form, k As Keys)
        ' ProcessCmdKey is non-public, so it is invoked by reflection with an empty Message and
        ' the key as keyData.
        GetType(Form).GetMethod("ProcessCmdKey", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, New Object() {New Message(), k})
    End Sub
End Class
