Imports System.IO
Imports System.Reflection
Imports System.Security
Imports Microsoft.Win32

Public Class StartTests
    ''' <summary>
    ''' Resolved from the folder of the assembly that defines AppHost, so the tests start the
    ''' executable built beside them.
    ''' </summary>
    Private Shared ReadOnly Exe As String = Path.Combine(Path.GetDirectoryName(GetType(AppHost).Assembly.Location), "PC Sunscreen.exe")
    ''' <summary>
    ''' Relative to HOME, this is the XML file where Mono keeps the current user's Run key values,
    ''' so it shows what start with Windows wrote.
    ''' </summary>
    Private Const RunValues = ".mono/registry/CurrentUser/software/microsoft/windows/currentversion/run/values.xml"

    ' The built program, started as a user does, with a HOME of its own; it is killed once
    ' done() holds (the first-run question waits). Returns the settings file and the day's log.
    Private Shared Function StartBuilt(home As String, done As Func(Of Boolean)) As (Settings As String, Log As String)
        ' The path is quoted because the file name has a space. UseShellExecute must be False for
        ' the EnvironmentVariables changes to reach the child.
        Dim info As New ProcessStartInfo("mono", $"""{Exe}""") With {.UseShellExecute = False}
        info.EnvironmentVariables("HOME") = home
        ' Without XDG_CONFIG_HOME, Mono puts the per-user application data folder under
        ' HOME/.config, which is where folder points.
        info.EnvironmentVariables.Remove("XDG_CONFIG_HOME")
        Dim folder = Path.Combine(home, ".config", "PC Sunscreen")
        Dim logFile = Path.Combine(folder, "Logs", Date.Now.ToString("yyyy-MM-dd") & ".log")
        Using p = Process.Start(info)
            Try
                ' Killed well before the first automatic update check, 20 s after the start, could run.
                Dim until = Date.Now.AddSeconds(15)
                ' Polls every 200 ms. After 15 s or an early exit the reads below run anyway, so a
                ' missing file fails the test with an exception.
                Do Until (File.Exists(logFile) AndAlso done()) OrElse p.HasExited OrElse Date.Now > until
                    Threading.Thread.Sleep(200)
                Loop
                ' Waits one second more, so a program that quits soon after writing its files
                ' still fails the next assertion.
                Threading.Thread.Sleep(1000)
                Assert.False(p.HasExited, "the program ended by itself")
                Return (File.ReadAllText(Path.Combine(folder, "Settings.json")), File.ReadAllText(logFile))
            Finally
                ' Runs on every path, failed assertions included, so no started copy outlives the
                ' test.
                If Not p.HasExited Then p.Kill()
                p.WaitForExit(5000)
            End Try
        End Using
    End Function

    Private Shared Function NewHome() As String
        ' A new folder per call, so each start finds no settings and behaves as a first run.
        Dim home = Path.Combine(Path.GetTempPath(), "pcs-start-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(home)
        Return home
    End Function

    <Fact>
    Public Sub TheBuiltProgramStartsWithDefaultsAndKeepsLogs30Days()
        Dim home = NewHome()
        Dim logs = Path.Combine(home, ".config", "PC Sunscreen", "Logs")
        Directory.CreateDirectory(logs)
        Dim old = Path.Combine(logs, "old.log"), recent = Path.Combine(logs, "recent.log")
        ' Last written 40 and 10 days ago, on either side of the 30-day limit, so the start must
        ' delete only old.log.
        File.WriteAllText(old, "x") : File.SetLastWriteTime(old, Date.Now.AddDays(-40))
        File.WriteAllText(recent, "x") : File.SetLastWriteTime(recent, Date.Now.AddDays(-10))
        Dim settingsFile = Path.Combine(home, ".config", "PC Sunscreen", "Settings.json")
        Dim result = StartBuilt(home, Function() File.Exists(settingsFile))
        ' Compared as written JSON text, so every saved default and the file's layout must match.
        Assert.Equal(SettingsJson.Write(AppSettings.CreateDefault()), result.Settings)
        Assert.Contains($"{AppHost.ProductTitle} {AppHost.VersionNumber} starting", result.Log)
        Assert.False(File.Exists(old))
        Assert.True(File.Exists(recent))
    End Sub

    <Fact>
    Public Sub TheBuiltProgramImportsTheClassicIniAndShortcut()
        Dim home = NewHome()
        Dim appData = Path.Combine(home, ".config")
        Dim startup = Path.Combine(appData, "Microsoft", "Windows", "Start Menu", "Programs", "Startup")
        Directory.CreateDirectory(startup)
        ' An empty shortcut named as the classic program's startup entry. The import must delete
        ' it and turn start with Windows on instead.
        File.WriteAllText(Path.Combine(startup, "SunScreen.lnk"), "")
        ' The first ini has no SleepA1 in [SETTINGS], so the second one is used.
        Directory.CreateDirectory(Path.Combine(appData, "SunScreen"))
        File.WriteAllText(Path.Combine(appData, "SunScreen", "CONFIG.INI"), "SleepA1=1" & vbCrLf & "[SETTINGS]" & vbCrLf & "DayTransp1=0" & vbCrLf)
        Directory.CreateDirectory(Path.Combine(appData, "PC SunScreen"))
        ' Radians from 06:00: Pi is 18:00, 4.4506 is 23:00, 0.2618 is 07:00; colours are &HBBGGRR.
        File.WriteAllLines(Path.Combine(appData, "PC SunScreen", "CONFIG.INI"), {"[Other]", "SleepA1=0", "[SETTINGS]",
            "SleepA1=4.4506", "EveningA1=3.14159", "WakeA1=0,2618", "DayCol1=16744448", "NightCol1=33023", "DayTransp1=90", "NightTransp1=60"})
        ' This name differs in case from the old ini's "PC SunScreen" folder; on a case-sensitive
        ' file system they are two folders.
        Dim settingsFile = Path.Combine(appData, "PC Sunscreen", "Settings.json")
        ' Start with Windows is then on, so the first-run question is skipped and marked done.
        Dim result = StartBuilt(home, Function() File.Exists(settingsFile) AndAlso File.ReadAllText(settingsFile).Contains("""FirstRunDone"": true"))
        Assert.False(File.Exists(Path.Combine(startup, "SunScreen.lnk")))
        ' values.xml stores the Run value XML-escaped, so the expected quoted path with /tray is
        ' escaped the same way.
        Assert.Contains(SecurityElement.Escape($"""{Exe}"" /tray"), File.ReadAllText(Path.Combine(home, RunValues)))
        Dim s = SettingsJson.Read(Of AppSettings)(result.Settings)
        ' One radian is 720/π ≈ 229.18 minutes after 06:00. So 3.14159 gives 1080, 4.4506 gives
        ' 360 + 1020 = 1380, and "0,2618", with its decimal comma, gives 360 + 60 = 420.
        Assert.Equal({1080, 1380, 420}, {s.EveningStart, s.Bedtime, s.WakeTime})
        ' 16744448 is &HFF8000, read as blue FF, green 80, red 00. 33023 is &H0080FF, read as red
        ' FF, green 80, blue 00.
        Assert.Equal(Color.FromArgb(0, 128, 255).ToArgb(), s.Screens(0).DayColour.ToArgb())
        Assert.Equal(Color.FromArgb(255, 128, 0).ToArgb(), s.Screens(0).NightColour.ToArgb())
        ' Strength is 100 minus the old transparency: 90 gives 10 and 60 gives 40.
        Assert.Equal({10, 40}, {s.Screens(0).DayStrength, s.Screens(0).NightStrength})
        Assert.Contains("Settings imported from the previous version (CONFIG.INI)", result.Log)
    End Sub

    <Fact>
    Public Sub TheClassicRegistrySettingsAreImported()
        ' This is where VB's SaveSetting stores an application's settings; these values sit in the
        ' SunScreen application's Control section.
        Const classic = "Software\VB and VBA Program Settings\SunScreen"
        Using key = Registry.CurrentUser.CreateSubKey(classic & "\Control")
            ' 5 radians is 25:05, so bedtime 01:05; evening is then held to 6 hours before it.
            key.SetValue("SleepA1", "5")
            key.SetValue("Showfilter1", "0")
            key.SetValue("Showfilter2", "0")
            ' Transparency 20 would give strength 80, but night strength is held to at most 70, as
            ' asserted below.
            key.SetValue("NightTransp2", "20")
        End Using
        Try
            Dim s = App.Run(Function() LegacyImport.TryImportSettings())
            ' Bedtime 1505 minutes wraps to 65, evening becomes 65 − 360 + 1440 = 1145, and wake
            ' keeps its default 360.
            Assert.Equal({1145, 65, 360}, {s.EveningStart, s.Bedtime, s.WakeTime})
            ' All attached screens off was a fault of the old program: the first is on again.
            Assert.True(s.Screens(0).Enabled)
            Assert.False(s.Screens(1).Enabled)
            Assert.Equal(70, s.Screens(1).NightStrength)
        Finally
            ' Removed in every case, so later tests import no classic settings.
            Registry.CurrentUser.DeleteSubKeyTree(classic)
        End Try
    End Sub

    <Fact>
    Public Sub ASecondLaunchShowsTheRunningCopy()
        ' Hidden first, so the window can only show again because the second launch reached this
        ' running copy.
        App.Run(Sub() AppHost.MainWindowIfCreated?.Hide())
        Try
            ' The second Main must return within 10 s instead of running a message loop of its
            ' own.
            Assert.True(Task.Run(Sub() AppHost.Main({})).Wait(10000))
            Dim until = Date.Now.AddSeconds(10)
            ' Pumps messages for up to 10 s while the running copy handles the second launch. A
            ' window not yet created counts as hidden.
            Do Until App.Run(Function() If(AppHost.MainWindowIfCreated?.Visible, False)) OrElse Date.Now > until
                App.Pump(100)
            Loop
            Assert.True(App.Run(Function() AppHost.MainWindowIfCreated.Visible))
        Finally
            App.Run(Sub() AppHost.MainWindowIfCreated?.Hide())
        End Try
    End Sub

    <Fact>
    Public Sub SettingsRoundTripAndReadTolerantly()
        ' The file's current text, written back in Finally so later tests keep their settings.
        Dim saved = SavedFile()
        Try
            Dim s = AppSettings.CreateDefault()
            s.Theme = ThemeMode.Dark : s.Language = "fr" : s.WindowBounds = New Rectangle(10, 20, 800, 600)
            s.ScreenAt(1).DayColour = Color.FromArgb(1, 2, 3) : s.Screens(1).Bounds = New Rectangle(1, 2, 3, 4)
            s.UpdateSkipVersion = "2.1.0" : s.StartMinimised = True
            s.Save()
            Assert.Equal(SettingsJson.Write(s), SettingsJson.Write(AppSettings.TryLoad()))
            ' Comments, trailing commas, a value of the wrong kind and an unknown key.
            File.WriteAllText(AppSettings.SettingsFile, "{ // note" & vbLf & """Bedtime"": ""late"", ""WakeTime"": 420, ""Extra"": 1, ""CloseToTray"": false, }")
            Dim loaded = AppSettings.TryLoad()
            ' "late" is of the wrong kind, so Bedtime keeps its default 1320. WakeTime 420 is read
            ' and Extra is ignored.
            Assert.Equal({1320, 420}, {loaded.Bedtime, loaded.WakeTime})
            Assert.False(loaded.CloseToTray)
        Finally
            RestoreFile(saved)
        End Try
    End Sub

    <Fact>
    Public Sub ADamagedSettingsFileIsSetAsideAndDefaultsComeBack()
        Dim saved = SavedFile()
        ' Kept so it can be put back, because LoadSettings replaces the settings in memory.
        Dim settings = App.Run(Function() AppHost.Settings)
        Dim folder = AppSettings.SettingsFolder
        Const damaged = "{ ""Bedtime"": 1300, "
        Try
            File.WriteAllText(AppSettings.SettingsFile, damaged)
            Dim before = Date.Now
            ' LoadSettings is private and static, so it is found by reflection and invoked on the
            ' program's thread.
            App.Run(Sub() GetType(AppHost).GetMethod("LoadSettings", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing))
            Dim aside = Directory.GetFiles(folder, "Settings.json.*.bak").Single(Function(f) File.ReadAllText(f) = damaged)
            ' "Settings.json." has 14 characters, so the 15-character yyyyMMdd-HHmmss stamp starts
            ' at index 14.
            Dim stamp = Date.ParseExact(Path.GetFileName(aside).Substring(14, 15), "yyyyMMdd-HHmmss", Globalization.CultureInfo.InvariantCulture)
            ' The lower bound is a second early because the stamp keeps whole seconds only.
            Assert.InRange(stamp, before.AddSeconds(-1), Date.Now)
            Dim defaults = SettingsJson.Write(AppSettings.CreateDefault())
            Assert.Equal(defaults, App.Run(Function() SettingsJson.Write(AppHost.Settings)))
            Assert.Equal(defaults, File.ReadAllText(AppSettings.SettingsFile))
            File.Delete(aside)
        Finally
            App.Run(Sub() AppHost.Settings = settings)
            RestoreFile(saved)
        End Try
    End Sub

    <Fact>
    Public Sub FillMissingHoldsValuesToTheirRanges()
        Dim saved = SavedFile()
        Try
            File.WriteAllText(AppSettings.SettingsFile, "{""MorningMinutes"": 900, ""Theme"": 7, ""LastScreen"": ""help"", ""Bedtime"": 1500, ""UpdateUrl"": null," &
                              """Screens"": [null, {""DayStrength"": 95, ""NightStrength"": -3, ""DayColour"": ""#80FF0000""}]}")
            Dim s = AppSettings.TryLoad()
            ' Each value is out of range: MorningMinutes 900 is held to 720, Theme 7 falls back to
            ' Light, and LastScreen "help" becomes "schedule".
            Assert.Equal(720, s.MorningMinutes)
            Assert.Equal(ThemeMode.Light, s.Theme)
            Assert.Equal("schedule", s.LastScreen)
            ' Bedtime 1500 wraps to 60, evening is held to 60 − 360 + 1440 = 1140, and wake stays
            ' 360.
            Assert.Equal({1140, 60, 360}, {s.EveningStart, s.Bedtime, s.WakeTime})
            Assert.Equal("", s.UpdateUrl)
            ' The null entry is dropped, leaving one screen.
            Assert.Single(s.Screens)
            ' 95 is held to 70 and −3 to 0. The colour's #80 alpha is dropped, leaving pure red.
            Assert.Equal({70, 0}, {s.Screens(0).DayStrength, s.Screens(0).NightStrength})
            Assert.Equal(Color.Red.ToArgb(), s.Screens(0).DayColour.ToArgb())
        Finally
            RestoreFile(saved)
        End Try
    End Sub

    <Fact>
    Public Sub SaveSettingsSoonSavesOnceAfterTheLastCall()
        Dim saved = SavedFile()
        Dim was = App.Run(Function() AppHost.Settings.TrayTipShown)
        Try
            App.Run(Sub()
                        AppHost.Settings.TrayTipShown = Not was
                        AppHost.SaveSettingsSoon()
                    End Sub)
            App.Pump(500)
            App.Run(Sub() AppHost.SaveSettingsSoon())
            App.Pump(500)
            ' At 1000 ms after the first call but only 500 ms after the second, nothing is
            ' written, so the delay counts from the last call.
            Assert.Equal(saved, File.ReadAllText(AppSettings.SettingsFile))
            App.Pump(700)
            ' 1200 ms after the last call, the flipped value is on disk.
            Assert.Equal(Not was, SettingsJson.Read(Of AppSettings)(File.ReadAllText(AppSettings.SettingsFile)).TrayTipShown)
            ' A marker that any further save would overwrite. It lasts another second, so the two
            ' calls made only one save.
            File.WriteAllText(AppSettings.SettingsFile, "marker")
            App.Pump(1000)
            Assert.Equal("marker", File.ReadAllText(AppSettings.SettingsFile))
        Finally
            App.Run(Sub() AppHost.Settings.TrayTipShown = was)
            RestoreFile(saved)
        End Try
    End Sub

    <Fact>
    Public Sub SessionEndSavesTheSettingsAndExits()
        Dim saved = SavedFile()
        Dim was = App.Run(Function() AppHost.Settings.NavCollapsed)
        Try
            App.Run(Sub() AppHost.Settings.NavCollapsed = Not was)
            ' A private static field; its window receives the session-end messages sent below.
            Dim watcher = GetType(AppHost).GetField("_exitWatcher", BindingFlags.NonPublic Or BindingFlags.Static)
            ' wParam 0: the session goes on.
            App.Run(Sub() App.Send(watcher.GetValue(Nothing), &H16, 0))
            ' With wParam 0 the program keeps running for 300 ms and writes nothing.
            Assert.False(App.Ended(300))
            Assert.Equal(saved, File.ReadAllText(AppSettings.SettingsFile))
            ' With wParam 1 the session ends: the flipped value must be saved and the program must
            ' end within 10 s.
            App.Run(Sub() App.Send(watcher.GetValue(Nothing), &H16, 1))
            Assert.True(App.Ended(10000))
            Assert.Equal(Not was, SettingsJson.Read(Of AppSettings)(File.ReadAllText(AppSettings.SettingsFile)).NavCollapsed)
        Finally
            RestoreFile(saved)
            ' The next App.Run starts the program again, from the restored file.
            App.Run(Sub() AppHost.Settings.NavCollapsed = was)
        End Try
    End Sub

    <Fact>
    Public Sub TheBuiltProgramRewritesAStaleStartWithWindowsPath()
        Dim home = NewHome()
        Dim values = Path.Combine(home, RunValues)
        Directory.CreateDirectory(Path.GetDirectoryName(values))
        ' A Run value from an older install pointing at another path, with its quotes escaped as
        ' values.xml stores them.
        File.WriteAllText(values, "<values><value name=""PC Sunscreen"" type=""string"">&quot;C:\Old\SunScreen.exe&quot; /tray</value></values>")
        Dim expected = SecurityElement.Escape($"""{Exe}"" /tray")
        StartBuilt(home, Function() File.ReadAllText(values).Contains(expected))
        ' Asserted again because StartBuilt also returns once its 15 s run out.
        Assert.Contains(expected, File.ReadAllText(values))
    End Sub

    ' In the test host Assembly.GetEntryAssembly() is Nothing, so turning it on is seen in the
    ' built program's starts above.
    <Fact>
    Public Sub StartWithWindowsOffRemovesTheRunValue()
        Const runKey = "Software\Microsoft\Windows\CurrentVersion\Run"
        ' Any real Run value, put back in Finally.
        Dim was = Registry.CurrentUser.OpenSubKey(runKey)?.GetValue("PC Sunscreen")
        Try
            ' The value points elsewhere, yet Enabled reads True.
            Registry.CurrentUser.CreateSubKey(runKey).SetValue("PC Sunscreen", """C:\Old\SunScreen.exe"" /tray")
            Assert.True(StartWithWindows.Enabled)
            StartWithWindows.Enabled = False
            Assert.False(StartWithWindows.Enabled)
            Assert.Null(Registry.CurrentUser.OpenSubKey(runKey).GetValue("PC Sunscreen"))
            ' Refreshing the path must not write the value back once it is off.
            StartWithWindows.RefreshPath()
            Assert.False(StartWithWindows.Enabled)
        Finally
            If was IsNot Nothing Then Registry.CurrentUser.CreateSubKey(runKey).SetValue("PC Sunscreen", was)
        End Try
    End Sub

    ' The running App's settings file, read once the App runs.
    Private Shared Function SavedFile() As String
        App.Run(Function() AppHost.Settings)
        Return File.ReadAllText(AppSettings.SettingsFile)
    End Function

    Private Shared Sub RestoreFile(text As String)
        ' Only the file is rewritten; callers put back any settings they changed in memory.
        File.WriteAllText(AppSettings.SettingsFile, text)
    End Sub
End Class
