''' <summary>
''' Builds a settings page with two cards: appearance, with theme and language pickers, and
''' behaviour, with five toggles. Each change is written straight into AppHost.Settings. Most toggle
''' handlers go through Change, which applies a setter to the shared settings and saves them. Theme,
''' language, start-with-Windows and hotkeys also call their own ThemeManager, AppHost or
''' StartWithWindows hooks. SyncFromSettings copies the current values back into the controls with
''' _loading set, so those writes are not treated as user changes. It runs on activation and on
''' ThemeChanged and LanguageChanged events.
''' </summary>
Public Class SettingsScreen : Inherits ScreenBase
    Private ReadOnly _theme As New SegmentedControl
    Private ReadOnly _language As New ThemedComboBox
    Private ReadOnly _startWithWindows As New ToggleSwitch
    Private ReadOnly _startMinimised As New ToggleSwitch
    Private ReadOnly _closeToTray As New ToggleSwitch
    Private ReadOnly _hotkeys As New ToggleSwitch
    Private ReadOnly _updates As New ToggleSwitch
    ''' <summary>
    ''' This is True only while SyncFromSettings writes into the controls, and every change handler
    ''' returns early while it is set.
    ''' </summary>
    Private _loading As Boolean

    Public Sub New()
        TitleKey = "settings.title"
        SubtitleKey = "settings.subtitle"

        Dim grid As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .BackColor = Color.Transparent}
        ' The appearance card gets a fixed row of 150 pixels, and the behaviour card takes the
        ' rest of the height.
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100)) : grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 150)) : grid.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim appearance As New Card With {.Dock = DockStyle.Fill}
        appearance.SetTitle("settings.appearance")
        Dim appearanceRow = Ui.Column()
        appearanceRow.Dock = DockStyle.Fill : appearanceRow.FlowDirection = FlowDirection.LeftToRight
        ' The option order must match the numeric values of ThemeMode, because the selected index
        ' is cast straight to ThemeMode and back.
        _theme.SetOptions({"theme.light", "theme.dark", "theme.blue"})

        _theme.Margin = New Padding(0)

        appearanceRow.Controls.Add(Ui.Stack("settings.theme", _theme))
        _language.Width = 220
        ' Languages are listed in enum order, so a combo index equals its AppLanguage value. Both
        ' the handler and SyncFromSettings rely on this.
        For Each l As AppLanguage In [Enum].GetValues(GetType(AppLanguage))
            _language.Items.Add(Loc.NativeName(l))
        Next
        Dim langCol = Ui.Stack("settings.language", _language)
        langCol.Margin = New Padding(32, 0, 0, 0)
        appearanceRow.Controls.Add(langCol)
        appearance.Controls.Add(appearanceRow)
        grid.Controls.Add(appearance, 0, 0)

        Dim behaviour As New Card With {.Dock = DockStyle.Fill} : behaviour.AutoScroll = True
        behaviour.SetTitle("settings.behaviour")
        Dim behaviourColumn = Ui.Column()
        behaviourColumn.Location = New Point(16, 40)
        AddToggle(behaviourColumn, _startWithWindows, "settings.startWithWindows", "settings.startWithWindowsHint")
        AddToggle(behaviourColumn, _startMinimised, "settings.startMinimised", "settings.startMinimisedHint")
        AddToggle(behaviourColumn, _closeToTray, "settings.closeToTray", "settings.closeToTrayHint")
        AddToggle(behaviourColumn, _hotkeys, "settings.hotkeys", "settings.hotkeysHint")
        AddToggle(behaviourColumn, _updates, "update.checkAutomatically", "settings.updatesHint")
        behaviour.Controls.Add(behaviourColumn)
        Fit.Column(behaviour, behaviourColumn)
        grid.Controls.Add(behaviour, 0, 1)
        Content.Controls.Add(grid)

        AddHandler _theme.SelectedIndexChanged, Sub()
                                                    If _loading Then Return
                                                    AppHost.Settings.Theme = CType(_theme.SelectedIndex, ThemeMode)
                                                    AppHost.SaveSettings()
                                                    ThemeManager.SetMode(AppHost.Settings.Theme)
                                                End Sub
        AddHandler _language.SelectedIndexChanged, Sub()
                                                       ' An index below zero, meaning nothing is selected,
                                                       ' is ignored. The language itself is stored by
                                                       ' AppHost.ChangeLanguage, not here.
                                                       If _loading OrElse _language.SelectedIndex < 0 Then Return
                                                       AppHost.ChangeLanguage(CType(_language.SelectedIndex, AppLanguage))
                                                   End Sub
        ' Start-with-Windows is not kept in AppSettings. It writes StartWithWindows.Enabled
        ' directly, and the sync reads it back from there.
        AddHandler _startWithWindows.Toggled, Sub() If Not _loading Then StartWithWindows.Enabled = _startWithWindows.IsOn
        AddHandler _startMinimised.Toggled, Sub() Change(Sub(s) s.StartMinimised = _startMinimised.IsOn)
        AddHandler _closeToTray.Toggled, Sub() Change(Sub(s) s.CloseToTray = _closeToTray.IsOn)
        AddHandler _updates.Toggled, Sub() Change(Sub(s) s.UpdateCheckAtStart = _updates.IsOn)
        AddHandler _hotkeys.Toggled, Sub()
                                         Change(Sub(s) s.HotkeysEnabled = _hotkeys.IsOn)
                                         ' Hotkeys are applied again only after Change has stored
                                         ' the new flag, and never during a sync.
                                         If Not _loading Then AppHost.ApplyHotkeys()
                                     End Sub
        AddHandler ThemeManager.ThemeChanged, Sub() SyncFromSettings()
        AddHandler Loc.LanguageChanged, Sub() SyncFromSettings()
    End Sub

    Private Shared Sub AddToggle(col As FlowLayoutPanel, t As ToggleSwitch, key As String, hintKey As String)
        t.Width = 560 : t.Height = 30 : t.Margin = New Padding(0)
        Loc.Bind(t, key)
        col.Controls.Add(t)
        Dim h = Ui.Label(hintKey, True)
        h.Margin = New Padding(48, 0, 0, 12)
        col.Controls.Add(h)
    End Sub

    Private Sub Change(apply As Action(Of AppSettings))
        If _loading Then Return
        apply(AppHost.Settings)
        AppHost.SaveSettings()
    End Sub

    Private Sub SyncFromSettings()
        Dim s = AppHost.Settings
        _loading = True
        ' Theme and language are read from ThemeManager and Loc rather than from the settings
        ' object. The toggles use SetSilently.
        _theme.SelectedIndex = CInt(ThemeManager.Mode)
        _language.SelectedIndex = CInt(Loc.Language)
        _startWithWindows.SetSilently(StartWithWindows.Enabled)
        _startMinimised.SetSilently(s.StartMinimised)
        _closeToTray.SetSilently(s.CloseToTray)
        _hotkeys.SetSilently(s.HotkeysEnabled)
        _updates.SetSilently(s.UpdateCheckAtStart)
        _loading = False
    End Sub
    Public Overrides Sub OnActivated()
        MyBase.OnActivated()
        SyncFromSettings()
    End Sub
End Class
