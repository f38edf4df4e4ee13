''' <summary>
''' Wraps a borderless TextBox that fills the panel's padded area, so the panel paints its own
''' border around it. The border is 1 pixel in Border colour normally, 2 pixels in Primary while the
''' inner box has focus, and 2 pixels in Danger when Invalid is set, which takes precedence over
''' focus. Text reads and writes pass straight through to the inner box, and clicks on the padding
''' move focus into it.
''' </summary>
Public Class TextField
    Inherits Panel
    Implements IThemed

    Public ReadOnly Property Box As New TextBox

    Public Sub New(Optional multiline As Boolean = False)
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        Padding = New Padding(8, 7, 8, 5)
        ' A multiline field is given 90 pixels of height so several lines and the vertical
        ' scrollbar fit.
        Height = If(multiline, 90, 34)
        Margin = New Padding(0, 0, 0, 12)
        Box.BorderStyle = BorderStyle.None
        Box.Font = Fonts.Body
        Box.Dock = DockStyle.Fill
        Box.Multiline = multiline
        If multiline Then Box.ScrollBars = ScrollBars.Vertical
        Controls.Add(Box)
        ' Focus belongs to the inner box, not the panel, so its focus events are what trigger the
        ' border repaint.
        AddHandler Box.GotFocus, AddressOf OnFocusChanged
        AddHandler Box.LostFocus, AddressOf OnFocusChanged
        ApplyTheme(ThemeManager.Current)
    End Sub

    Public Overrides Property Text As String
        Get
            Return Box.Text
        End Get
        Set(v As String)
            Box.Text = v
        End Set
    End Property

    Private _invalid As Boolean
    Public Property Invalid As Boolean
        Get
            Return _invalid
        End Get
        Set(v As Boolean)
            _invalid = v
            Invalidate()
        End Set
    End Property

    Public Sub SetPlaceholder(key As String)
        ' EM_SETCUEBANNER shows the text in the empty box.
        Loc.OnChange(Me, Sub() NativeMethods.SendMessage(Box.Handle, &H1501, IntPtr.Zero, Loc.T(key)))
    End Sub

    Public Sub ApplyTheme(p As Palette) Implements IThemed.ApplyTheme
        BackColor = p.InputBack
        Box.BackColor = p.InputBack
        Box.ForeColor = p.Ink
        Invalidate()
    End Sub

    Public ReadOnly Property ThemeChildren As Boolean Implements IThemed.ThemeChildren
        Get
            Return False
        End Get
    End Property

    Private Sub OnFocusChanged(sender As Object, e As EventArgs)
        Invalidate()
    End Sub

    Protected Overrides Sub OnClick(e As EventArgs)
        Box.Focus()
        MyBase.OnClick(e)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim p = ThemeManager.Current
        ' Invalid is checked first, so an invalid field shows Danger even while focused.
        Dim border = If(_invalid, p.Danger, If(Box.Focused, p.Primary, p.Border))
        Using pen As New Pen(border, If(Box.Focused OrElse _invalid, 2, 1))
            If Box.Focused OrElse _invalid Then
                ' The 1-pixel inset keeps both pixels of the 2-pixel pen inside the panel's edges.
                e.Graphics.DrawRectangle(pen, 1, 1, Width - 2, Height - 2)
            Else
                ' Width - 1 and Height - 1 put the 1-pixel border on the last visible column and
                ' row.
                e.Graphics.DrawRectangle(pen, 0, 0, Width - 1, Height - 1)
            End If
        End Using
    End Sub
End Class
