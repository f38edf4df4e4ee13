' Draws an on/off switch as a rounded track with a white knob and an optional label; Checked is a
' hidden alias for IsOn. Setting IsOn raises Toggled and starts a 15 ms timer that steps _anim
' toward 0 or 1 until it reaches the new state. SetSilently jumps straight to a state with no
' event and no animation. OnPaint derives the track colour, knob position and focus ring from
' _anim and DPI-scaled sizes, and takes the label colour from the nearest ancestor with a non-Auto
' surface role.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

<DefaultEvent("Toggled")>
Public Class ToggleSwitch
    Inherits Control
    Implements IThemed

    Private _checked As Boolean
    Private _hover As Boolean
    ''' <summary>
    ''' 0 is the off position and colour, 1 is on; values in between occur only while the timer
    ''' runs.
    ''' </summary>
    Private _anim As Single
    ''' <summary>
    ''' Its Tick event runs on the UI thread, so Animate can change _anim and call Invalidate
    ''' directly.
    ''' </summary>
    Private ReadOnly _timer As New Timer With {.Interval = 15}

    Public Event Toggled As EventHandler

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.Selectable Or ControlStyles.SupportsTransparentBackColor, True)
        Cursor = Cursors.Hand
        Font = Fonts.Body
        Height = 28
        Width = 180
        TabStop = True
        AddHandler _timer.Tick, AddressOf Animate
    End Sub

    <DefaultValue(False)>
    Public Property IsOn As Boolean
        Get
            Return _checked
        End Get
        Set(v As Boolean)
            ' An unchanged value returns early, so no event is raised and no animation is
            ' restarted.
            If _checked = v Then Return
            _checked = v
            ' The state is stored and the timer started before Toggled fires, so handlers already
            ' see the new IsOn.
            _timer.Start()
            RaiseEvent Toggled(Me, EventArgs.Empty)
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property [Checked] As Boolean
        Get
            Return IsOn
        End Get
        Set(v As Boolean)
            IsOn = v
        End Set
    End Property

    Public Sub SetSilently(value As Boolean)
        _checked = value
        ' Setting _anim directly skips the animation, and Toggled is not raised, which suits
        ' loading a state without reacting to it.
        _anim = If(value, 1.0F, 0.0F)
        Invalidate()
    End Sub

    Public Sub ApplyTheme(p As Palette) Implements IThemed.ApplyTheme
        Invalidate()
    End Sub

    Public ReadOnly Property ThemeChildren As Boolean Implements IThemed.ThemeChildren
        Get
            Return False
        End Get
    End Property

    Private Sub Animate(sender As Object, e As EventArgs)
        Dim target = If(_checked, 1.0F, 0.0F)
        ' Each tick moves 0.2 toward the target; if the state flips mid-animation, the knob
        ' reverses from where it is.
        _anim += If(target > _anim, 0.2F, -0.2F)
        ' Snapping once within 0.2 ends the run after about five ticks and keeps float error from
        ' overshooting the target.
        If Math.Abs(_anim - target) < 0.2F Then
            _anim = target : _timer.Stop()
        End If
        Invalidate()
    End Sub

    Protected Overrides Sub OnClick(e As EventArgs)
        ' Going through IsOn makes clicks raise Toggled and animate.
        IsOn = Not IsOn
        MyBase.OnClick(e)
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' Space toggles the switch like a click, through IsOn.
        If e.KeyCode = Keys.Space Then IsOn = Not IsOn
        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        _hover = True
        Invalidate()
        MyBase.OnMouseEnter(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        _hover = False
        Invalidate()
        MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        ' The label is drawn in OnPaint, so a text change needs a repaint.
        Invalidate()
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnGotFocus(e As EventArgs)
        MyBase.OnGotFocus(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnLostFocus(e As EventArgs)
        MyBase.OnLostFocus(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim p = ThemeManager.Current
        Dim g = e.Graphics
        g.Clear(Draw.ParentBack(Me))
        g.SmoothingMode = SmoothingMode.AntiAlias

        ' At factor 1 the track is 38 by 20, and the knob is 14 wide, 3 pixels in from the track
        ' edges.
        Dim trackH = Dpi.Px(Me, 20), trackW = Dpi.Px(Me, 38)
        Dim trackY = (Height - trackH) \ 2
        Dim track As New RectangleF(1, trackY, trackW, trackH)

        ' Dark palettes use a fixed grey for the off track; light ones mix Border with 35% Muted.
        Dim offColor = If(p.IsDark, Color.FromArgb(80, 86, 94), Draw.Mix(p.Border, p.Muted, 0.35))
        Dim onColor = If(_hover, p.PrimaryHover, p.Primary)
        ' The track colour blends from off to on by _anim, so it changes in step with the knob; a
        ' disabled switch uses flat Disabled.
        Dim trackColor = If(Enabled, Draw.Mix(offColor, onColor, _anim), p.Disabled)
        Using trackPath = Draw.RoundedRect(track, trackH / 2.0F), br As New SolidBrush(trackColor)
            g.FillPath(br, trackPath)
        End Using

        ' The knob x is 4 + 18 × _anim at factor 1, running from x = 4 when off to x = 22 when on.
        Dim knob = trackH - Dpi.Px(Me, 6), kx = track.X + Dpi.Px(Me, 3) + (trackW - knob - Dpi.Px(Me, 6)) * _anim
        Using br As New SolidBrush(Color.White)
            g.FillEllipse(br, kx, trackY + Dpi.Px(Me, 3), knob, knob)
        End Using

        If Focused AndAlso ShowFocusCues Then
            ' The ring sits 2 pixels outside the track with a radius of half its height, so it
            ' stays pill-shaped.
            Using pen As New Pen(p.Primary, 1.0F), fr = Draw.RoundedRect(New RectangleF(track.X - 2, track.Y - 2, track.Width + 4, track.Height + 4), (trackH + 4) / 2.0F)
                g.DrawPath(pen, fr)
            End Using
        End If

        If Text <> "" Then
            ' The label starts 10 logical pixels after the track, and EndEllipsis truncates it to
            ' the remaining width.
            Dim tx = CInt(track.Right) + Dpi.Px(Me, 10)
            TextRenderer.DrawText(g, Text, Font, New Rectangle(tx, 0, Width - tx, Height), If(Enabled, Me.ForeColorFor(p), p.Disabled), TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
        End If
    End Sub

    Private Function ForeColorFor(p As Palette) As Color
        Dim role = SurfaceRole.Auto
        Dim c As Control = Parent
        ' The walk stops at the first ancestor whose role is not Auto; if none has one, the role
        ' stays Auto and the label uses Ink.
        While c IsNot Nothing AndAlso role = SurfaceRole.Auto
            role = ThemeManager.GetRole(c)
            c = c.Parent
        End While
        Return If(role = SurfaceRole.Nav, p.NavFore, p.Ink)
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The timer is disposed only on an explicit dispose, not from a finalizer.
        If disposing Then _timer.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
