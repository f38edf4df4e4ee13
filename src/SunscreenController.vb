' Keeps the on/off, pause, preview and adjust state for the screen tint, and turns it into one
' TintWindow per screen through Apply, which every command, timer tick and system event ends with.
' Apply grows or shrinks the window list to match ScreenLayout.ScreensPrimaryFirst, then shows
' each enabled screen's tint or hides its window. A 30-second timer re-applies the schedule, and a
' second timer ends a pause. Display, power and time events are sent to the UI thread through
' OnUi. BeginAdjust hands one window to the user for dragging, Apply leaves it alone meanwhile,
' and AdjustFinished stores the result in the settings.
Option Strict On
Option Explicit On

Imports Microsoft.Win32

''' <summary>The single owner of the screen tint. Forms only request changes through here, which keeps the state in
''' one place, and applies it either to the live clock or to whatever is being previewed in Settings.</summary>
Public NotInheritable Class SunscreenController
    Implements IDisposable

    ''' <summary>
    ''' Indexed like the screen list, so window i always covers screen i; Apply adds windows at the
    ''' end and removes them from the end.
    ''' </summary>
    Private ReadOnly _windows As New List(Of TintWindow)
    ''' <summary>
    ''' 30000 ms, so a tint driven by the schedule is recomputed every 30 seconds.
    ''' </summary>
    Private ReadOnly _timer As New Windows.Forms.Timer With {.Interval = 30000}
    ''' <summary>
    ''' Its Tick calls Resume, which stops it, so it fires at most once per pause.
    ''' </summary>
    Private ReadOnly _pauseTimer As New Windows.Forms.Timer
    ''' <summary>
    ''' Date.MinValue means not paused; because IsPaused compares against Date.Now, a pause already
    ''' counts as over before the timer fires.
    ''' </summary>
    Private _pausedUntil As Date = Date.MinValue
    Private _preview As PreviewKind = PreviewKind.None
    ''' <summary>
    ''' Only read while _preview is PreviewKind.Time.
    ''' </summary>
    Private _previewMinute As Double
    ''' <summary>
    ''' -1 when no screen is being adjusted, otherwise the index of the window being adjusted.
    ''' </summary>
    Private _adjustingScreen As Integer = -1

    ''' <summary>Raised whenever the state changes, to redraw the UI.</summary>
    Public Event Changed As EventHandler

    Public Sub New()
        AddHandler _timer.Tick, Sub() Apply(True)
        AddHandler _pauseTimer.Tick, Sub() [Resume]()
        ' These are shared static events, so Dispose removes the same handlers.
        AddHandler SystemEvents.DisplaySettingsChanged, AddressOf DisplayChanged
        AddHandler SystemEvents.PowerModeChanged, AddressOf PowerChanged
        AddHandler SystemEvents.TimeChanged, AddressOf TimeChanged
        ' No window is created here; the first Apply runs from Start, a command or a timer tick.
        CheckScreens()
        _timer.Start()
    End Sub

    Private ReadOnly Property S As AppSettings
        Get
            Return AppHost.Settings
        End Get
    End Property

    ' --- state -------------------------------------------------------------------------------------------------

    Public ReadOnly Property IsOn As Boolean
        Get
            Return S.IsOn
        End Get
    End Property

    Public ReadOnly Property IsPaused As Boolean
        Get
            Return _pausedUntil > Date.Now
        End Get
    End Property

    Public ReadOnly Property PausedUntil As Date
        Get
            Return _pausedUntil
        End Get
    End Property

    Public ReadOnly Property IsShowing As Boolean
        Get
            Return IsOn AndAlso Not IsPaused
        End Get
    End Property

    Public ReadOnly Property Preview As PreviewKind
        Get
            Return _preview
        End Get
    End Property

    Public ReadOnly Property IsAdjusting As Boolean
        Get
            Return _adjustingScreen >= 0
        End Get
    End Property

    Public ReadOnly Property ShownMinute As Double
        Get
            ' Uses the preview minute only for a Time preview; Day and Night previews still report
            ' the live minute.
            Return If(_preview = PreviewKind.Time, _previewMinute, DaylightSchedule.MinuteOfDay(Date.Now))
        End Get
    End Property

    ''' <summary>Where the day sits right now.</summary>
    Public Function PhaseNow() As PhaseInfo
        Return DaylightSchedule.PhaseAt(DaylightSchedule.MinuteOfDay(Date.Now), S.EveningStart, S.Bedtime, S.WakeTime,
            S.MorningMinutes)
    End Function

    ''' <summary>The tint that should be showing now, for the given screen.</summary>
    Public Function TintNow(Optional screenIndex As Integer = 0) As Tint
        Return DaylightSchedule.TintAt(DaylightSchedule.MinuteOfDay(Date.Now), S.EveningStart, S.Bedtime, S.WakeTime,
            S.MorningMinutes, S.ColoursFor(screenIndex))
    End Function

    ''' <summary>The tint currently being shown for the given screen - the live or previewed time, unless a manual
    ''' preview (Day/Night) overrides it.</summary>
    Public Function TintShown(screenIndex As Integer) As Tint
        Dim t As ScreenTint = S.ColoursFor(screenIndex)
        ' Day and Night ignore the clock and use that screen's fixed colour and strength; Time
        ' runs the schedule at the preview minute.
        Select Case _preview
            Case PreviewKind.Day : Return New Tint(t.DayColour, t.DayStrength)
            Case PreviewKind.Night : Return New Tint(t.NightColour, t.NightStrength)
            Case PreviewKind.Time : Return DaylightSchedule.TintAt(_previewMinute, S.EveningStart, S.Bedtime, S.WakeTime,
                S.MorningMinutes, t)
        End Select
        ' PreviewKind.None, or any kind not listed, falls back to the live tint.
        Return TintNow(screenIndex)
    End Function

    ''' <summary>One short line describing the current state.</summary>
    Public Function StatusText() As String
        ' Off takes priority over paused, and paused over the phase.
        If Not IsOn Then Return Loc.T("status.off")
        If IsPaused Then Return Loc.F("status.pausedUntil", _pausedUntil.ToString("t", Loc.Culture))
        Dim phase As PhaseInfo = PhaseNow()
        ' The percentage comes from screen 0's tint.
        Return Loc.F("status.phasePercent", PhaseName(phase.Phase), TintNow().Percent)
    End Function

    Public Shared Function PhaseName(p As DayPhase) As String
        Select Case p
            Case DayPhase.Evening : Return Loc.T("phase.evening")
            Case DayPhase.Night : Return Loc.T("phase.night")
            Case DayPhase.Morning : Return Loc.T("phase.morning")
            ' DayPhase.Day and any other value get the day name.
            Case Else : Return Loc.T("phase.day")
        End Select
    End Function

    ' --- commands ----------------------------------------------------------------------------------------------

    Public Sub SetOn(value As Boolean)
        S.IsOn = value
        ' Only switching on clears a pause; switching off leaves _pausedUntil as it is.
        If value Then
            _pausedUntil = Date.MinValue
            _pauseTimer.Stop()
        End If
        Apply(True)
    End Sub

    Public Sub Toggle()
        ' While paused, Toggle resumes instead of switching off.
        If IsOn AndAlso IsPaused Then [Resume]() Else SetOn(Not IsOn)
    End Sub

    Public Sub Pause(minutes As Integer)
        _pausedUntil = Date.Now.AddMinutes(minutes)
        _pauseTimer.Stop()
        ' Interval is in milliseconds, so 30 minutes gives 1,800,000; zero or negative minutes are
        ' raised to one second.
        _pauseTimer.Interval = Math.Max(1000, minutes * 60000)
        _pauseTimer.Start()
        Apply(True)
    End Sub

    Public Sub PauseUntilMorning()
        ' The schedule's Arc from the current minute of day to WakeTime, rounded up to whole
        ' minutes; Math.Max keeps the pause at least one minute long.
        Dim minutes As Integer = CInt(Math.Ceiling(DaylightSchedule.Arc(
            DaylightSchedule.MinuteOfDay(Date.Now), S.WakeTime)))
        Pause(Math.Max(1, minutes))
    End Sub

    Public Sub [Resume]()
        _pausedUntil = Date.MinValue
        _pauseTimer.Stop()
        Apply(True)
    End Sub

    Public Sub SettingsChanged()
        Apply(True)
    End Sub

    Public Sub SetPreview(kind As PreviewKind, Optional minute As Double = 0)
        _preview = kind
        ' The minute is stored after passing through DaylightSchedule.Wrap, and is kept even for
        ' kinds other than Time.
        _previewMinute = DaylightSchedule.Wrap(minute)
        Apply(True)
    End Sub

    Public Sub EndPreview()
        ' Skips Apply and the Changed event when no preview is active.
        If _preview <> PreviewKind.None Then SetPreview(PreviewKind.None)
    End Sub

    Public Sub ResetToDefaults()
        S.EveningStart = DaylightSchedule.DefaultEvening
        S.Bedtime = DaylightSchedule.DefaultBedtime
        S.WakeTime = DaylightSchedule.DefaultWake
        S.MorningMinutes = DaylightSchedule.DefaultMorning
        S.SameOnAllScreens = True
        ' An empty Bounds means the whole screen, so each tint covers its full screen again.
        For Each t In S.Screens
            t.ResetColours()
            t.Enabled = True
            t.Bounds = Rectangle.Empty
        Next
        Apply(True)
    End Sub

    ' --- applying the state to the windows ---------------------------------------------------------------------

    Private Sub Apply(raiseChanged As Boolean)
        Dim screens As List(Of Rectangle) = ScreenLayout.ScreensPrimaryFirst()
        ' make sure there is one tint window per screen
        Do While _windows.Count < screens.Count
            ' The new window's index is its position in the list.
            Dim w As New TintWindow(_windows.Count)
            AddHandler w.AdjustFinished, AddressOf AdjustFinished
            _windows.Add(w)
        Loop
        Do While _windows.Count > screens.Count
            Dim last As TintWindow = _windows(_windows.Count - 1)
            _windows.RemoveAt(_windows.Count - 1)
            ' Removed windows are disposed here, since nothing else holds them.
            last.Dispose()
        Loop

        ' A preview shows even while the tint is off or paused.
        Dim showing As Boolean = IsShowing OrElse _preview <> PreviewKind.None
        For i As Integer = 0 To screens.Count - 1
            Dim w As TintWindow = _windows(i)
            ' A window being dragged is left alone, so a tick or event does not overwrite the area
            ' the user is editing.
            If w.IsAdjusting Then Continue For
            Dim t As ScreenTint = S.ScreenAt(i)
            Dim coveredArea As Rectangle = If(t.Bounds.IsEmpty, screens(i), t.Bounds)
            If showing AndAlso t.Enabled Then
                Dim shown As Tint = TintShown(i)
                ' Both the area to cover and the whole screen are passed to the window.
                w.SetParameters(shown.Colour, shown.Strength, coveredArea, screens(i))
                If Not w.Visible Then w.Show()
            ElseIf w.Visible Then
                w.Hide()
            End If
        Next
        ' Only BeginAdjust passes False, and it raises Changed itself once the adjust has started.
        If raiseChanged Then RaiseEvent Changed(Me, EventArgs.Empty)
    End Sub

    ''' <summary>Starts the dragging and resizing of one screen's tint.</summary>
    Public Sub BeginAdjust(screenIndex As Integer)
        ' Only one screen can be adjusted at a time.
        If IsAdjusting Then Return
        ' Changed is not raised here because BeginAdjust raises it once at the end.
        Apply(False)                         ' make sure the window exists
        ' Checked after Apply, so an index is valid whenever its screen exists.
        If screenIndex < 0 OrElse screenIndex >= _windows.Count Then Return
        _adjustingScreen = screenIndex
        Dim screens As List(Of Rectangle) = ScreenLayout.ScreensPrimaryFirst()
        Dim t As ScreenTint = S.ScreenAt(screenIndex)
        Dim shown As Tint = TintShown(screenIndex)
        With _windows(screenIndex)
            ' Parameters are set again because Apply may have skipped or hidden this window while
            ' its screen was disabled or the tint was not showing.
            .SetParameters(shown.Colour, shown.Strength, If(t.Bounds.IsEmpty, screens(screenIndex), t.Bounds),
                screens(screenIndex))
            .BeginAdjust()
        End With
        RaiseEvent Changed(Me, EventArgs.Empty)
    End Sub

    Private Sub AdjustFinished(sender As Object, keep As Boolean)
        Dim w As TintWindow = CType(sender, TintWindow)
        ' Cleared before the final Apply, so the window is no longer skipped there.
        _adjustingScreen = -1
        If keep Then
            Dim screens As List(Of Rectangle) = ScreenLayout.ScreensPrimaryFirst()
            Dim area As Rectangle = w.Bounds
            ' an area that covers the whole screen is stored as Empty
            S.ScreenAt(w.ScreenIndex).Bounds =
                If(w.ScreenIndex < screens.Count AndAlso area = screens(w.ScreenIndex), Rectangle.Empty, area)
            ' Keeping an area also enables the screen, and the current layout signature is saved
            ' with it so CheckScreens can later spot a different arrangement.
            S.ScreenAt(w.ScreenIndex).Enabled = True
            S.ScreenSignature = ScreenLayout.Signature()
            ' Settings are saved only when the result is kept; on cancel the final Apply puts the
            ' stored area back.
            AppHost.SaveSettings()
        End If
        Apply(True)
    End Sub

    ''' <summary>Makes a screen's tint cover the whole screen again.</summary>
    Public Sub CoverWholeScreen(screenIndex As Integer)
        ' Changed in memory only; nothing here saves the settings.
        S.ScreenAt(screenIndex).Bounds = Rectangle.Empty
        Apply(True)
    End Sub

    Private Sub CheckScreens()
        ' if a monitor got connected or removed, a covered area that is stored is reset to the whole screen
        ' A reset happens only when some screen has a stored area and the arrangement differs from
        ' the one saved with it.
        If Not S.Screens.All(Function(t) t.Bounds.IsEmpty) AndAlso S.ScreenSignature <> ScreenLayout.Signature() Then
            ' Stored areas are cleared in memory and not saved here.
            Log.Info("Monitor arrangement changed - the sunscreen covers whole screens")
            For Each t In S.Screens
                t.Bounds = Rectangle.Empty
            Next
        End If
    End Sub

    Private Sub OnUi(action As Action)
        Dim f As MainForm = AppHost.MainWindowIfCreated
        ' Runs the action asynchronously on the main window's thread when called from another
        ' thread, and directly when there is no window handle yet.
        If f IsNot Nothing AndAlso f.IsHandleCreated AndAlso f.InvokeRequired Then
            f.BeginInvoke(action)
        Else
            action.Invoke()
        End If
    End Sub

    Private Sub DisplayChanged(sender As Object, e As EventArgs)
        OnUi(Sub()
                 CheckScreens()
                 Apply(True)
             End Sub)
    End Sub

    Private Sub PowerChanged(sender As Object, e As PowerModeChangedEventArgs)
        ' Only resuming from sleep re-applies; the other power modes are ignored.
        If e.Mode = PowerModes.Resume Then OnUi(Sub() Apply(True))
    End Sub

    Private Sub TimeChanged(sender As Object, e As EventArgs)
        OnUi(Sub() Apply(True))
    End Sub

    Public Sub Start()
        ' Builds the windows for the first time and raises Changed.
        Apply(True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Removes the same static handlers the constructor added.
        RemoveHandler SystemEvents.DisplaySettingsChanged, AddressOf DisplayChanged
        RemoveHandler SystemEvents.PowerModeChanged, AddressOf PowerChanged
        RemoveHandler SystemEvents.TimeChanged, AddressOf TimeChanged
        _timer.Dispose()
        _pauseTimer.Dispose()
        ' Each window is disposed before the list is cleared.
        For Each w In _windows
            w.Dispose()
        Next
        _windows.Clear()
    End Sub

End Class
