Imports System.ComponentModel

''' <summary>The translucent tint rectangle layered on top of the desktops.</summary>
''' <remarks>One window is created per monitor. In adjust mode it becomes
''' a normal resizable/moveable window with a small instruction panel centred
''' over it; outside adjust mode it is click-through.</remarks>
Friend Class TintWindow
    Inherits Form

    ''' <summary>
    ''' keep is True for Done, Enter or a user close during adjust, and False for Cancel or Escape.
    ''' </summary>
    Public Event AdjustFinished(sender As Object, keep As Boolean)


    Private _opacityPercent As Double = 10
    Private _screenBounds As Rectangle
    Private _adjusting As Boolean
    ''' <summary>
    ''' Drives KeepOnTop every 2 s while the window is visible.
    ''' </summary>
    Private ReadOnly _topTimer As New Timer With {.Interval = 2000}

    Private ReadOnly _panel As New Card()
    Private ReadOnly _instructions As New Label()
    Private ReadOnly _done As ModernButton = ModernButton.Create("adjust.done", ButtonKind.Primary, Glyphs.Accept)
    Private ReadOnly _wholeScreen As ModernButton = ModernButton.Create("adjust.wholeScreen", ButtonKind.Secondary, Glyphs.Restore)
    Private ReadOnly _cancel As ModernButton = ModernButton.Create("common.cancel", ButtonKind.Secondary, "")

    Public Sub New(screenIndex As Integer)
        _ScreenIndex = screenIndex
        AutoScaleMode = Windows.Forms.AutoScaleMode.None
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        TopMost = True
        ControlBox = False
        MinimizeBox = False
        MaximizeBox = False
        Text = "PC Sunscreen"
        Icon = AppHost.AppIcon
        Font = Fonts.Body
        ThemeManager.SetRole(Me, SurfaceRole.Stimulus)
        MinimumSize = New Size(80, 60)

        _panel.Visible = False
        _panel.Size = New Size(560, 150)
        _instructions.AutoSize = False
        _instructions.Font = Fonts.Strong
        _instructions.TextAlign = ContentAlignment.MiddleCenter
        _instructions.Dock = DockStyle.Top
        _instructions.Height = 56
        Loc.Bind(_instructions, "adjust.instructions")
        Dim buttons As New FlowLayoutPanel With {
        .Dock = DockStyle.Bottom,
        .Height = 46,
        .FlowDirection = FlowDirection.RightToLeft,
        .BackColor = Color.Transparent,
        .WrapContents = False}
        _done.Margin = New Padding(8, 0, 0, 0)
        _wholeScreen.Margin = New Padding(8, 0, 0, 0)
        _cancel.Margin = New Padding(8, 0, 0, 0)
        ' Right-to-left flow places Done at the right, then Cancel, then Whole screen at the left.
        buttons.Controls.Add(_done)
        buttons.Controls.Add(_cancel)
        buttons.Controls.Add(_wholeScreen)
        _panel.Controls.Add(_instructions)
        _panel.Controls.Add(buttons)
        Controls.Add(_panel)
        AddHandler _done.Click, AddressOf FinishAdjust_Done
        AddHandler _cancel.Click, AddressOf FinishAdjust_Cancel
        AddHandler _wholeScreen.Click, AddressOf SpanScreen
        AddHandler _topTimer.Tick, AddressOf KeepOnTop
    End Sub

    Public ReadOnly Property ScreenIndex As Integer
    Private _boundsBefore As Rectangle

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp = MyBase.CreateParams
            ' WS_EX_LAYERED, WS_EX_TOOLWINDOW, WS_EX_TOPMOST. Outside adjust mode
            ' also WS_EX_TRANSPARENT and WS_EX_NOACTIVATE so clicks pass through.
            cp.ExStyle = cp.ExStyle Or &H80000 Or &H80 Or &H8
            ' These styles apply only when the handle is created. Later switches into and out of
            ' adjust mode go through ApplyStyles.
            If Not _adjusting Then cp.ExStyle = cp.ExStyle Or &H20 Or &H8000000
            Return cp
        End Get
    End Property

    ''' <summary>
    ''' Outside adjust mode, showing the tint must not take focus from the user's current window.
    ''' </summary>
    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return Not _adjusting
        End Get
    End Property

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        ApplyStyles()
    End Sub

    Private Sub ApplyStyles()
        ' Before the handle exists, CreateParams already supplies the styles.
        If Not IsHandleCreated Then Return
        ' GWL_EXSTYLE
        Dim exStyle = NativeMethods.GetWindowLong(Handle, -20)
        ' The layered and tool-window bits always stay set; only
        ' WS_EX_TRANSPARENT and WS_EX_NOACTIVATE are toggled for adjust mode.
        exStyle = exStyle Or &H80000 Or &H80
        If _adjusting Then
            exStyle = exStyle And Not (&H20 Or &H8000000)
        Else
            exStyle = exStyle Or &H20 Or &H8000000
        End If
        NativeMethods.SetWindowLong(Handle, -20, exStyle)
        ' Adjust mode raises opacity to at least 60% so the rectangle can be seen while it is
        ' dragged. Alpha is clamped to 0–255: 10% gives CByte(25.5) = 26, and 60% gives 153.
        Dim pct = If(_adjusting, Math.Max(_opacityPercent, 60), _opacityPercent)
        Dim alpha = CByte(2.55 * Math.Max(0.0, Math.Min(100.0, pct)))
        ' LWA_ALPHA
        NativeMethods.SetLayeredWindowAttributes(Handle, 0, alpha, 2)
        ' SWP_NOSIZE Or SWP_NOMOVE Or SWP_NOACTIVATE Or SWP_FRAMECHANGED
        NativeMethods.SetWindowPos(Handle, NativeMethods.HWND_TOPMOST, 0, 0, 0, 0, &H33)
    End Sub

    ''' <summary>Put this tint window back at the very top of the z-order.
    ''' Windows keeps TOPMOST windows in activation order: any tint that gets
    ''' activated or moved (e.g. programmatically resized during live adjust, or
    ''' foreground-activated by the user) drops out of the top group and buries
    ''' the other tints. This is the periodic safety net for that.</summary>
    Private Sub KeepOnTop()
        ' Skipped during adjust so the window the user is working with is not re-ordered.
        If Not Visible OrElse _adjusting OrElse Not IsHandleCreated Then Return
        ' SWP_NOSIZE Or SWP_NOMOVE Or SWP_NOACTIVATE Or SWP_NOOWNERZORDER
        NativeMethods.SetWindowPos(Handle, NativeMethods.HWND_TOPMOST, 0, 0, 0, 0, &H213)
    End Sub

    ''' <summary>Never let the framework rescale this window: it is sized and
    ''' positioned in physical pixels by the engine. On mixed-DPI multi-monitor
    ''' setups Windows would auto-scale it on every move and it would come back
    ''' with a wrong size on the wrong screen.</summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' WM_DPICHANGED is swallowed, so the framework never rescales it.
        If m.Msg = &H2E0 Then Return
        MyBase.WndProc(m)
    End Sub

    ''' <summary>Update the tint colour, opacity, placement and screen rectangle
    ''' computed by the engine.</summary>
    Public Sub SetParameters(colour As Color, opacityPercent As Double, area As Rectangle, screenBounds As Rectangle)
        ' The form's BackColor cannot carry transparency, so alpha is forced to 255 and
        ' see-through comes from the layered alpha. Comparing ARGB avoids a repaint when the
        ' colour is unchanged.
        If BackColor.ToArgb() <> Color.FromArgb(255, colour).ToArgb() Then BackColor = Color.FromArgb(255, colour)
        _opacityPercent = opacityPercent
        _screenBounds = screenBounds
        ' Only set Bounds when it actually changes: a redundant SetWindowPos
        ' can briefly shuffle the window in the z-order.
        If Not _adjusting AndAlso Bounds <> area Then Bounds = area
        ApplyStyles()
    End Sub

    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        MyBase.OnVisibleChanged(e)
        If Visible Then
            _topTimer.Start()
        Else
            _topTimer.Stop()
        End If
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        CentrePanel()
    End Sub

    Private Sub CentrePanel()
        ' Clamping at 0 keeps the panel's top-left corner inside a window smaller than the 560×150
        ' panel. The minimum window size is 80×60.
        _panel.Left = Math.Max(0, (ClientSize.Width - _panel.Width) \ 2)
        _panel.Top = Math.Max(0, (ClientSize.Height - _panel.Height) \ 2)
    End Sub

    Public ReadOnly Property IsAdjusting() As Boolean
        Get
            Return _adjusting
        End Get
    End Property

    ''' <summary>Turn this window into an adjustable (resizable/moveable) window.</summary>
    Public Sub BeginAdjust()
        If _adjusting Then Return
        ' Saved so Cancel can restore the original rectangle.
        _boundsBefore = Bounds
        _adjusting = True
        ' Changing FormBorderStyle keeps the client size and so changes the outer bounds.
        ' Reassigning Bounds keeps the outer rectangle where it was.
        Dim outerBounds = Bounds
        FormBorderStyle = FormBorderStyle.Sizable
        Bounds = outerBounds
        _panel.Visible = True
        Dpi.ScaleOnce(_panel)
        ThemeManager.Apply(_panel)
        CentrePanel()
        ApplyStyles()
        If Not Visible Then Show()
        Activate()
    End Sub

    Private Sub FinishAdjust(keep As Boolean)
        If Not _adjusting Then Return
        ' Read before the border is removed, because that step changes Bounds.
        Dim newBounds = Bounds
        _adjusting = False
        _panel.Visible = False
        FormBorderStyle = FormBorderStyle.None
        Bounds = If(keep, newBounds, _boundsBefore)
        ApplyStyles()
        ' Raised only after the click-through styles are back in place.
        RaiseEvent AdjustFinished(Me, keep)
    End Sub

    Private Sub FinishAdjust_Done(sender As Object, e As EventArgs)
        FinishAdjust(True)
    End Sub

    Private Sub FinishAdjust_Cancel(sender As Object, e As EventArgs)
        FinishAdjust(False)
    End Sub

    Private Sub SpanScreen(sender As Object, e As EventArgs)
        ' _screenBounds stays empty until SetParameters has supplied it.
        If Not _screenBounds.IsEmpty Then Bounds = _screenBounds
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If _adjusting Then
            ' These keys are handled only in adjust mode; other keys fall through.
            If keyData = Keys.Escape Then
                FinishAdjust(False)
                Return True
            ElseIf keyData = Keys.Enter Then
                FinishAdjust(True)
                Return True
            End If
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' A user close, such as Alt+F4, never destroys the window: during adjust it commits like
        ' Done, otherwise it hides. Other close reasons close normally.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            If _adjusting Then FinishAdjust(True) Else Hide()
        Else
            MyBase.OnFormClosing(e)
        End If
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The timer is not in a components container, so it is disposed here.
        If disposing Then _topTimer.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
