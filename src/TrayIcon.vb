Imports System.Drawing.Drawing2D

''' <summary>The system-tray icon and its menu. The program stays running in
''' the tray, so the window can be closed while the tint keeps working.</summary>
Public NotInheritable Class TrayIcon
    Implements IDisposable
    Private ReadOnly _icon As New NotifyIcon()
    Private ReadOnly _menu As New ContextMenuStrip()
    ''' <summary>
    ''' The icon this class built and owns. It is disposed when replaced and on Dispose.
    ''' </summary>
    Private _drawn As Icon
    ''' <summary>
    ''' A built key always contains "|", so it never matches this start value, and the first
    ''' UpdateIcon always draws.
    ''' </summary>
    Private _lastKey As String = ""
    ' what the current balloon does when clicked (its queued action, or the
    ' default of summoning the window); Nothing while no balloon is showing
    Private _tipAction As System.Action

    Public Sub New()
        ' the app icon, at this display's small-icon size
        _icon.Icon = New Icon(AppHost.AppIcon, SystemInformation.SmallIconSize)
        _icon.ContextMenuStrip = _menu
        _icon.Visible = True

        AddHandler _icon.MouseClick,
            Sub(s, e)
                If e.Button = MouseButtons.Left Then AppHost.ShowMainWindow("")
            End Sub
        ' a left-click on a balloon runs its queued action, or shows the
        ' window when nothing is queued
        AddHandler _icon.BalloonTipClicked,
            Sub()
                ' Take and clear the action before running it, so it runs once. If it shows
                ' another balloon, that balloon's new action is kept.
                Dim action = _tipAction
                _tipAction = Nothing
                If action IsNot Nothing Then
                    action()
                    Return
                End If
                AppHost.ShowMainWindow("")
            End Sub
        ' A closed or timed-out balloon drops its action, so a later click can't run it.
        AddHandler _icon.BalloonTipClosed, Sub() _tipAction = Nothing
        ' rebuild the menu fresh each time it opens, so it always reflects now
        AddHandler _menu.Opening, Sub() BuildMenu()
        AddHandler AppHost.Sunscreen.Changed, Sub() UpdateIcon()
        ' re-draw on a language change too
        AddHandler Loc.LanguageChanged, Sub() UpdateIcon()
        UpdateIcon()
    End Sub


    ' ---- Icon --------------------------------------------------------------

    Private Sub UpdateIcon()
        Dim sunscreen = AppHost.Sunscreen
        Dim t = "PC Sunscreen" & Environment.NewLine & sunscreen.StatusText()
        ' NotifyIcon.Text throws for text longer than 127 characters, so cut it short instead.
        _icon.Text = If(t.Length > 127, t.Substring(0, 127), t)

        Dim showing = sunscreen.IsShowing
        Dim tintNow = sunscreen.TintNow(0)
        ' Don't keep redrawing the icon image if nothing has changed - showing and colours pretty much
        ' define everything
        Dim key = $"{showing}|{tintNow.Colour.ToArgb()}"
        If key = _lastKey Then Return
        _lastKey = key

        Try
            ' The app icon, with a tint-coloured state dot bottom right (mid-grey when
            ' not showing); renders at the device's small-icon size
            Dim size = SystemInformation.SmallIconSize
            Using bmp As New Bitmap(size.Width, size.Height)
                Using g = Graphics.FromImage(bmp)
                    g.SmoothingMode = SmoothingMode.AntiAlias
                    Using appIcon As New Icon(AppHost.AppIcon, size)
                        g.DrawIcon(appIcon, New Rectangle(0, 0, size.Width, size.Height))
                    End Using
                    ' Dot diameter is 45% of the width. At 16 px: d = 7 and the dot sits at
                    ' (9,9), 6×6. The -1 keeps the rim inside the bitmap.
                    Dim d = CInt(size.Width * 0.45)
                    Dim dot = New Rectangle(size.Width - d, size.Height - d, d - 1, d - 1)
                    Using fill = New SolidBrush(If(showing, tintNow.Colour, Color.FromArgb(150, 150, 150))),
                          rim = New Pen(Color.White, Math.Max(1, size.Width / 16))
                        g.FillEllipse(fill, dot)
                        g.DrawEllipse(rim, dot)
                    End Using
                End Using
                ' GetHicon makes an unmanaged handle that FromHandle doesn't own. Clone an
                ' owned copy, then destroy the handle so it doesn't leak.
                Dim h = bmp.GetHicon()
                Dim ico As Icon = Icon.FromHandle(h).Clone()
                NativeMethods.DestroyIcon(h)
                ' Assign the new icon before disposing the old one, so the tray never holds a
                ' disposed icon.
                _icon.Icon = ico
                _drawn?.Dispose()
                _drawn = ico
            End Using
        Catch ex As Exception
            ' _lastKey is already updated, so a failed draw is not retried until the state or
            ' colour changes.
            Log.Error("Tray icon", ex)
        End Try
    End Sub

    ''' <summary>The one-time balloon the first time you quit: "still running".</summary>
    Public Sub ShowRunningTip()
        If AppHost.Settings.TrayTipShown Then Return
        ' Mark and save before showing, so the tip appears only once.
        AppHost.Settings.TrayTipShown = True
        AppHost.SaveSettings()
        ' No action, so a click falls back to showing the window.
        _tipAction = Nothing
        _icon.ShowBalloonTip(6000, "PC Sunscreen", Loc.T("tray.stillRunning"), ToolTipIcon.Info)
    End Sub

    ''' <summary>A one-shot balloon showing <paramref name="text"/>. Clicking it runs
    ''' <paramref name="onClick"/> (or, when none is given, shows the window);
    ''' left un-clicked it just times out.</summary>
    Public Sub ShowTip(text As String, Optional onClick As System.Action = Nothing)
        _tipAction = onClick
        ' A clickable balloon stays up longer (10 s versus 4 s) to give time to act on it.
        _icon.ShowBalloonTip(If(onClick Is Nothing, 4000, 10000), "PC Sunscreen", text, ToolTipIcon.Info)
    End Sub

    ' ---- Menu (rebuilt on open, so it always reflects the current state) ----

    Private Sub BuildMenu()
        _menu.Renderer = New ThemedToolStripRenderer()
        _menu.Font = Fonts.Body
        ' Iterate over a copy, because disposing an item removes it from its owner's Items
        ' collection.
        For Each it As ToolStripItem In _menu.Items.Cast(Of ToolStripItem)().ToList()
            it.Dispose()
        Next
        _menu.Items.Clear()
        Dim sunscreen = AppHost.Sunscreen

        Dim open As New ToolStripMenuItem(Loc.T("tray.open")) With {.Font = Fonts.Strong}
        AddHandler open.Click, Sub() AppHost.ShowMainWindow("")
        _menu.Items.Add(open)
        _menu.Items.Add(New ToolStripSeparator())

        Dim status As New ToolStripMenuItem(sunscreen.StatusText()) With {.Enabled = False}
        _menu.Items.Add(status)
        ' The shortcut is shown as a hint only; nothing here registers it.
        Dim onToggle As New ToolStripMenuItem($"{Loc.T("tray.on")}   (Ctrl+Alt+S)") With {.Checked = sunscreen.IsOn}
        ' Toggling goes through Change, which saves settings. Pause and resume items don't.
        AddHandler onToggle.Click, Sub() Change(
            Sub() sunscreen.SetOn(Not sunscreen.IsOn))
        _menu.Items.Add(onToggle)

        ' Pause and resume are offered only while on. When paused, a single Resume replaces
        ' the pause durations.
        If sunscreen.IsOn Then
            If sunscreen.IsPaused Then
                Dim [resume] As New ToolStripMenuItem(Loc.T("tray.resume"))
                AddHandler [resume].Click, Sub() sunscreen.Resume()
                _menu.Items.Add([resume])
            Else
                Dim pause = New ToolStripMenuItem(Loc.T("tray.pause"))
                For Each m In {15, 30, 60, 120}
                    ' Each click handler captures its own copy of the minute value.
                    Dim minutes = m
                    Dim t = New ToolStripMenuItem(DaylightSchedule.FormatDuration(minutes))
                    AddHandler t.Click, Sub() sunscreen.Pause(minutes)
                    pause.DropDownItems.Add(t)
                Next
                pause.DropDownItems.Add(New ToolStripSeparator())
                Dim untilMorning As New ToolStripMenuItem(
                     Loc.F("tray.pauseUntilMorning",
                         DaylightSchedule.FormatTime(AppHost.Settings.WakeTime)))
                AddHandler untilMorning.Click, Sub() sunscreen.PauseUntilMorning()
                pause.DropDownItems.Add(untilMorning)
                _menu.Items.Add(pause)
            End If
        End If

        _menu.Items.Add(New ToolStripSeparator())
        Dim schedule As New ToolStripMenuItem(Loc.T("tray.schedule"))
        AddHandler schedule.Click, Sub() AppHost.ShowMainWindow("schedule")
        _menu.Items.Add(schedule)
        Dim colours As New ToolStripMenuItem(Loc.T("tray.colours"))
        AddHandler colours.Click, Sub() AppHost.ShowMainWindow("colours")
        _menu.Items.Add(colours)
        _menu.Items.Add(New ToolStripSeparator())
        Dim check As New ToolStripMenuItem(Loc.T("help.checkUpdates"))
        AddHandler check.Click, Sub() AppHost.ShowUpdateWindow(Nothing)
        _menu.Items.Add(check)
        ' Shift is read each time the menu opens, so the Publish item appears only when the
        ' menu is opened with Shift held.
        If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
            Dim publish As New ToolStripMenuItem("Publish update…")
            AddHandler publish.Click, Sub() AppHost.ShowPublishUpdate(Nothing)
            _menu.Items.Add(publish)
        End If
        Dim [exit] As New ToolStripMenuItem(Loc.T("tray.exit"))
        AddHandler [exit].Click, Sub() AppHost.RequestExit()
        _menu.Items.Add([exit])

        ' Theme each submenu's dropdown — the ContextMenuStrip pushes its renderer
        ' to itself only, and a submenu's dropdown is a separate tool-strip window.
        For Each item As ToolStripMenuItem In _menu.Items.OfType(Of ToolStripMenuItem)()
            If item.HasDropDownItems Then
                item.DropDown.Renderer = New ThemedToolStripRenderer()
            End If
        Next
    End Sub


    ''' <summary>
    ''' Runs the change, then saves settings.
    ''' </summary>
    Private Shared Sub Change(action As System.Action)
        action()
        AppHost.SaveSettings()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Hide the icon first, so it leaves the tray at once instead of lingering until
        ' hovered.
        _icon.Visible = False
        _icon.Dispose()
        _menu.Dispose()
        ' Disposed last, after the NotifyIcon that was still showing it.
        _drawn?.Dispose()
    End Sub

End Class
