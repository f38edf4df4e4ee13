''' <summary>
''' The one and only window. The shell (a fixed nav rail, a top bar and a screen
''' host) never leaves; screens are swapped into the host. A screen may veto
''' leaving.
''' </summary>
Public Class MainForm : Inherits Form

    ''' <summary>
    ''' Each screen id is used as the key in the nav rail, the factory table and the screen cache,
    ''' so all three must use the same strings.
    ''' </summary>
    Public Const ScreenSchedule As String = "schedule"
    Public Const ScreenColours As String = "colours"
    Public Const ScreenSettings As String = "settings"
    Public Const ScreenHelp As String = "help"

    Private ReadOnly _nav As New NavRail
    Private ReadOnly _top As New TopBar
    Private ReadOnly _host As New Panel
    ''' <summary>
    ''' Each screen is built on first use and then kept here for the life of the form, so a screen
    ''' keeps its state when the user comes back to it.
    ''' </summary>
    Private ReadOnly _screens As New Dictionary(Of String, ScreenBase)
    Private ReadOnly _factories As New Dictionary(Of String, Func(Of ScreenBase))
    Private _current As ScreenBase
    ''' <summary>
    ''' This starts as an empty string rather than Nothing, so the first ShowScreen call with any
    ''' real id does not match it and goes ahead.
    ''' </summary>
    Private _currentId As String = ""

    ''' <summary>When set, a close is honoured instead of hiding to the tray.</summary>
    Friend Property Quitting As Boolean

    Public Sub New()
        SuspendLayout()
        AutoScaleMode = AutoScaleMode.None
        Text = "PC Sunscreen"
        Icon = AppHost.AppIcon
        Font = Fonts.Body
        KeyPreview = True
        ThemeManager.SetRole(Me, SurfaceRole.Canvas)

        _nav.AddItem(ScreenSchedule, "nav.schedule", Glyphs.Clock, False)
        _nav.AddItem(ScreenColours, "nav.colours", Glyphs.Color, False)
        _nav.AddItem(ScreenSettings, "nav.settings", Glyphs.Settings, True)
        _nav.AddItem(ScreenHelp, "nav.help", Glyphs.Help, True)
        _nav.Collapsed = AppHost.Settings.NavCollapsed
        AddHandler _nav.ItemClicked, Sub(s, id) ShowScreen(id)
        AddHandler _nav.CollapsedChanged, Sub()
                                              AppHost.Settings.NavCollapsed = _nav.Collapsed
                                              AppHost.SaveSettings()
                                          End Sub

        _factories(ScreenSchedule) = Function() New ScheduleScreen
        _factories(ScreenColours) = Function() New ColoursScreen
        _factories(ScreenSettings) = Function() New SettingsScreen
        _factories(ScreenHelp) = Function() New HelpScreen

        _host.Dock = DockStyle.Fill
        ThemeManager.SetRole(_host, SurfaceRole.Canvas)

        ' The host is added first, so its Fill docking is laid out last and takes whatever space
        ' the top bar and the nav rail leave.
        Controls.Add(_host)
        Controls.Add(_top)
        Controls.Add(_nav)
        ResumeLayout(False)

        AddHandler _top.HideClicked, Sub() HideToTray()
        AddHandler _top.StatusClicked, Sub() ShowScreen(ScreenSchedule)
        RestoreWindow()
        ThemeManager.Apply(Me)
    End Sub

    ''' <summary>Shows a screen, unless the current one refuses to be left.</summary>
    Public Function ShowScreen(id As String) As Boolean
        ' Choosing the current id again does nothing and still counts as success, so the active
        ' screen is not deactivated and activated again.
        If id = _currentId Then Return True
        Dim target = GetOrCreate(id)
        If target Is Nothing Then Return False
        ' The veto is checked only after the target is known to exist; if the current screen
        ' refuses, nothing has changed yet.
        If _current IsNot Nothing AndAlso Not _current.CanLeave() Then Return False

        ' Layout is suspended while the old screen is hidden and the new one shown, so the host
        ' lays out only once. The old screen is deactivated before the new one is activated.
        _host.SuspendLayout()
        If _current IsNot Nothing Then
            _current.Visible = False
            _current.OnDeactivated()
        End If
        _current = target
        _currentId = id
        target.Visible = True
        target.BringToFront()
        _host.ResumeLayout(True)
        _nav.SelectedId = id
        target.OnActivated()
        ' Only the schedule and colours screens are recorded as the last screen, so settings and
        ' help are not reopened this way.
        If id = ScreenSchedule OrElse id = ScreenColours Then
            AppHost.Settings.LastScreen = id
        End If
        Return True
    End Function

    Private Function GetOrCreate(id As String) As ScreenBase
        Dim s As ScreenBase = Nothing
        If _screens.TryGetValue(id, s) Then Return s
        Dim f As Func(Of ScreenBase) = Nothing
        ' An id with no factory returns Nothing, and ShowScreen reports that as False.
        If Not _factories.TryGetValue(id, f) Then Return Nothing
        s = f()
        ' A new screen is scaled, hidden, added to the host and themed before it is first shown,
        ' so ShowScreen only has to toggle visibility.
        Dpi.ScaleOnce(s)
        _screens(id) = s
        s.Visible = False
        _host.Controls.Add(s)
        ThemeManager.Apply(s)
        Return s
    End Function

    Private Sub RestoreWindow()
        StartPosition = FormStartPosition.Manual
        Dim area = Screen.PrimaryScreen.WorkingArea
        Dim saved = AppHost.Settings.WindowBounds
        ' The handle is created before Dpi.ScaleOnce and Dpi.Px run on this form, which gives them
        ' a real window to work with.
        If Not IsHandleCreated Then CreateHandle()
        Dpi.ScaleOnce(Me)
        ' The default 1040x760 and the minimum 900x660 are passed through Dpi.Px and then clamped
        ' to the working area. For example, if Dpi.Px gave 2080 on a 1920-wide area, the width
        ' would become 1920.
        Dim initial = New Size(Math.Min(Dpi.Px(Me, 1040), area.Width), Math.Min(Dpi.Px(Me, 760), area.Height))
        MinimumSize = New Size(Math.Min(Dpi.Px(Me, 900), area.Width), Math.Min(Dpi.Px(Me, 660), area.Height))
        If ScreenLayout.IsOnScreen(saved) Then
            Bounds = saved
        Else
            ' This centres the window in the working area. A 1040x760 window in a 1920x1040 area
            ' starting at 0,0 is placed at 440,140.
            Bounds = New Rectangle(area.X + (area.Width - initial.Width) \ 2, area.Y + (area.Height - initial.Height) \ 2, initial.Width, initial.Height)
        End If
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Swallowing WM_DPICHANGED stops the automatic rescale on a DPI change.
        If m.Msg = &H2E0 Then Return
        MyBase.WndProc(m)
    End Sub

    Private Sub SaveWindow()
        ' Only bounds taken in the Normal, visible state are stored, so a minimised or maximised
        ' rectangle never becomes the size that is restored.
        If WindowState = FormWindowState.Normal AndAlso Visible Then AppHost.Settings.WindowBounds = Bounds
    End Sub

    Protected Overrides Sub OnResizeEnd(e As EventArgs)
        MyBase.OnResizeEnd(e)
        SaveWindow()
    End Sub

    Public Sub ShowFromTray()
        If Not Visible Then Show()
        If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
        ' If the window comes back from the tray before OnShown has picked a screen, the last
        ' remembered screen is opened.
        If _current Is Nothing Then ShowScreen(AppHost.Settings.LastScreen)
        Activate()
        BringToFront()
    End Sub

    Public Sub HideToTray()
        ' _current is deactivated but not cleared, so OnVisibleChanged activates the same screen
        ' again when the window returns.
        If _current IsNot Nothing Then _current.OnDeactivated()
        SaveWindow() : AppHost.SaveSettings()
        Hide()
        AppHost.Tray.ShowRunningTip()
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        If _current Is Nothing Then ShowScreen(AppHost.Settings.LastScreen)
    End Sub

    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        MyBase.OnVisibleChanged(e)
        ' This pairs with HideToTray: each time the window becomes visible again, the current
        ' screen receives OnActivated.
        If Visible AndAlso _current IsNot Nothing Then _current.OnActivated()
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' A minimise is turned into hiding to the tray. The state is set back to Normal first, so
        ' SaveWindow stores the bounds and the window returns unminimised. Quitting skips this.
        If WindowState = FormWindowState.Minimized AndAlso Visible AndAlso Not Quitting Then
            WindowState = FormWindowState.Normal
            HideToTray()
        End If
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        SaveWindow()
        ' While not quitting, a close by the user is cancelled and becomes either hiding to the
        ' tray or an exit request, depending on CloseToTray. Any other close reason goes on to
        ' close.
        If Not Quitting AndAlso e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            If AppHost.Settings.CloseToTray Then HideToTray() Else AppHost.RequestExit()
            Return
        End If
        ' The current screen gets a last OnDeactivated only when the window really closes.
        If _current IsNot Nothing Then _current.OnDeactivated()
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' Esc hides to the tray. Ctrl+1/2 jump to the schedule and colours,
    ''' F1 opens help.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Keys are matched as exact combinations, so Ctrl+Shift+1 does not count as Ctrl+1 and
        ' goes on to the base handler.
        Select Case keyData
            Case Keys.Escape : HideToTray() : Return True
            Case Keys.Control Or Keys.D1 : ShowScreen(ScreenSchedule) : Return True
            Case Keys.Control Or Keys.D2 : ShowScreen(ScreenColours) : Return True
            ' Ctrl+Shift+U is also handled here and passes this form to AppHost.ShowPublishUpdate.
            Case Keys.Control Or Keys.Shift Or Keys.U : AppHost.ShowPublishUpdate(Me) : Return True
            Case Keys.F1 : ShowScreen(ScreenHelp) : Return True
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
End Class
