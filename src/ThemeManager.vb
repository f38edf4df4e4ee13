' Holds the current Palette, one of three built by BuildPalette, and walks control trees to push
' its colours onto controls. SetMode replaces the palette, re-applies it to every open form, and
' then raises ThemeChanged, so handlers see the new Current and forms that are already recoloured.
' ApplyOne recurses through Controls, and each control's surface role is either set through
' SetRole or inherited from its parent. Form roots start at Canvas and other roots at Surface.
' StyleGrid sets a grid's layout once, while ColourGrid only colours and is re-run by ApplyOne on
' each switch.
Option Strict On
Option Explicit On

''' <summary>Global theme state and the runtime application engine. Controls take part through
''' IThemed (ApplyTheme) and a surface role set with SetRole.</summary>
Public NotInheritable Class ThemeManager
    ''' <summary>
    ''' Shared event raised with a Nothing sender. Handlers stay referenced by this Shared event
    ''' until they are removed.
    ''' </summary>
    Public Shared Event ThemeChanged As EventHandler

    ''' <summary>
    ''' The field initializer makes Light the starting theme until SetMode is called.
    ''' </summary>
    Private Shared _current As Palette = BuildLight()
    ''' <summary>
    ''' RoleBox wraps the enum because ConditionalWeakTable requires a reference-type value. Keying
    ''' on the control means recording a role does not keep a control alive.
    ''' </summary>
    Private Shared ReadOnly _roles As New System.Runtime.CompilerServices.ConditionalWeakTable(Of Control, RoleBox)

    Private NotInheritable Class RoleBox
        Public Role As SurfaceRole
    End Class

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Current As Palette
        Get
            Return _current
        End Get
    End Property

    Public Shared ReadOnly Property Mode As ThemeMode
        Get
            Return _current.Mode
        End Get
    End Property

    ''' <summary>Switches the theme, re-applies the whole tree of every open form and raises ThemeChanged.</summary>
    Public Shared Sub SetMode(ByVal mode As ThemeMode)
        ' A new Palette is built on every call, even for the current mode, so anyone holding the
        ' old instance still sees the old colours.
        _current = BuildPalette(mode)

        ' ToList snapshots OpenForms, so the loop does not enumerate the live collection while
        ' Apply runs.
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            Apply(f)
        Next

        RaiseEvent ThemeChanged(Nothing, EventArgs.Empty)
    End Sub

    Public Shared Function BuildPalette(ByVal mode As ThemeMode) As Palette
        Select Case mode
            Case ThemeMode.Dark : Return BuildDark()
            Case ThemeMode.Blue : Return BuildBlue()
            ' Light and any unlisted ThemeMode value both produce the light palette.
            Case Else : Return BuildLight()
        End Select
    End Function

    Private Shared Function BuildLight() As Palette
        Dim p As New Palette()
        p.Mode = ThemeMode.Light
        p.IsDark = False

        p.Canvas = Color.FromArgb(238, 242, 246)
        p.Surface = Color.White
        p.SurfaceAlt = Color.FromArgb(246, 248, 250)
        p.Panel = Color.FromArgb(246, 248, 250)
        p.InputBack = Color.White

        p.Ink = Color.FromArgb(27, 39, 51)
        p.Muted = Color.FromArgb(91, 107, 123)
        p.Disabled = Color.FromArgb(160, 170, 180)

        p.Border = Color.FromArgb(213, 221, 229)
        p.GridLine = Color.FromArgb(232, 237, 242)

        p.Primary = Color.FromArgb(9, 85, 149)
        p.PrimaryHover = Color.FromArgb(14, 103, 178)
        p.PrimaryPressed = Color.FromArgb(7, 70, 124)
        p.PrimarySoft = Color.FromArgb(220, 233, 246)
        p.OnPrimary = Color.White

        p.NavBack = Color.FromArgb(12, 46, 82)
        p.NavFore = Color.White
        p.NavMuted = Color.FromArgb(165, 189, 214)
        p.NavSelected = Color.FromArgb(9, 85, 149)
        p.HeaderBack = Color.White
        p.HeaderFore = Color.FromArgb(27, 39, 51)

        p.Danger = Color.FromArgb(180, 35, 24)
        p.DangerSoft = Color.FromArgb(253, 236, 234)
        p.Success = Color.FromArgb(22, 128, 61)
        p.SuccessSoft = Color.FromArgb(225, 245, 232)
        p.Warning = Color.FromArgb(176, 106, 0)
        p.WarningSoft = Color.FromArgb(255, 243, 220)

        p.ChartBack = Color.White
        p.ChartFore = Color.FromArgb(27, 39, 51)
        p.ChartGrid = Color.FromArgb(226, 232, 238)
        p.RightEye = Color.FromArgb(214, 39, 40)
        p.LeftEye = Color.FromArgb(31, 119, 180)
        p.Stimulus = Color.FromArgb(44, 160, 44)
        ' The first three Series entries repeat RightEye, LeftEye and Stimulus, so charts colour
        ' those series consistently; the same pattern holds in every palette.
        p.Series = {
            Color.FromArgb(214, 39, 40), Color.FromArgb(31, 119, 180), Color.FromArgb(44, 160, 44),
            Color.FromArgb(255, 127, 14), Color.FromArgb(148, 103, 189), Color.FromArgb(140, 86, 75)}
        Return p
    End Function

    Private Shared Function BuildDark() As Palette
        Dim p As New Palette()
        p.Mode = ThemeMode.Dark
        ' Only the dark palette sets IsDark; Blue is a light palette.
        p.IsDark = True

        p.Canvas = Color.FromArgb(23, 25, 28)
        p.Surface = Color.FromArgb(33, 36, 40)
        p.SurfaceAlt = Color.FromArgb(42, 46, 51)
        p.Panel = Color.FromArgb(38, 42, 47)
        p.InputBack = Color.FromArgb(28, 31, 35)

        p.Ink = Color.FromArgb(232, 234, 237)
        p.Muted = Color.FromArgb(154, 163, 173)
        p.Disabled = Color.FromArgb(95, 102, 110)

        p.Border = Color.FromArgb(58, 63, 70)
        p.GridLine = Color.FromArgb(48, 52, 58)

        p.Primary = Color.FromArgb(61, 139, 218)
        p.PrimaryHover = Color.FromArgb(86, 158, 230)
        p.PrimaryPressed = Color.FromArgb(44, 114, 186)
        p.PrimarySoft = Color.FromArgb(30, 58, 86)
        p.OnPrimary = Color.White

        p.NavBack = Color.FromArgb(17, 19, 22)
        p.NavFore = Color.FromArgb(232, 234, 237)
        p.NavMuted = Color.FromArgb(130, 140, 150)
        p.NavSelected = Color.FromArgb(40, 70, 104)
        p.HeaderBack = Color.FromArgb(28, 31, 35)
        p.HeaderFore = Color.FromArgb(232, 234, 237)

        p.Danger = Color.FromArgb(239, 97, 85)
        p.DangerSoft = Color.FromArgb(70, 32, 30)
        p.Success = Color.FromArgb(87, 200, 120)
        p.SuccessSoft = Color.FromArgb(28, 60, 40)
        p.Warning = Color.FromArgb(240, 180, 70)
        p.WarningSoft = Color.FromArgb(70, 55, 25)

        p.ChartBack = Color.FromArgb(33, 36, 40)
        p.ChartFore = Color.FromArgb(220, 224, 228)
        p.ChartGrid = Color.FromArgb(55, 60, 66)
        p.RightEye = Color.FromArgb(255, 99, 99)
        p.LeftEye = Color.FromArgb(92, 170, 255)
        p.Stimulus = Color.FromArgb(110, 220, 120)
        p.Series = {
            Color.FromArgb(255, 99, 99), Color.FromArgb(92, 170, 255), Color.FromArgb(110, 220, 120),
            Color.FromArgb(255, 170, 70), Color.FromArgb(190, 150, 240), Color.FromArgb(200, 150, 120)}
        Return p
    End Function

    Private Shared Function BuildBlue() As Palette
        Dim p As New Palette()
        p.Mode = ThemeMode.Blue
        p.IsDark = False

        p.Canvas = Color.FromArgb(191, 205, 219)
        p.Surface = Color.FromArgb(222, 231, 240)
        p.SurfaceAlt = Color.FromArgb(207, 219, 231)
        p.Panel = Color.FromArgb(153, 180, 209)
        p.InputBack = Color.FromArgb(244, 248, 252)

        p.Ink = Color.FromArgb(16, 33, 54)
        p.Muted = Color.FromArgb(54, 78, 105)
        p.Disabled = Color.FromArgb(120, 138, 158)

        p.Border = Color.FromArgb(132, 158, 188)
        p.GridLine = Color.FromArgb(185, 202, 220)

        p.Primary = Color.FromArgb(31, 78, 121)
        p.PrimaryHover = Color.FromArgb(42, 97, 148)
        p.PrimaryPressed = Color.FromArgb(24, 62, 98)
        p.PrimarySoft = Color.FromArgb(176, 199, 224)
        p.OnPrimary = Color.White

        p.NavBack = Color.FromArgb(31, 78, 121)
        p.NavFore = Color.White
        p.NavMuted = Color.FromArgb(190, 210, 230)
        p.NavSelected = Color.FromArgb(91, 128, 168)
        p.HeaderBack = Color.FromArgb(153, 180, 209)
        p.HeaderFore = Color.FromArgb(16, 33, 54)

        p.Danger = Color.FromArgb(170, 30, 20)
        p.DangerSoft = Color.FromArgb(246, 222, 220)
        p.Success = Color.FromArgb(20, 115, 55)
        p.SuccessSoft = Color.FromArgb(214, 238, 222)
        p.Warning = Color.FromArgb(160, 95, 0)
        p.WarningSoft = Color.FromArgb(246, 233, 205)

        p.ChartBack = Color.FromArgb(236, 242, 248)
        p.ChartFore = Color.FromArgb(16, 33, 54)
        p.ChartGrid = Color.FromArgb(196, 210, 226)
        p.RightEye = Color.FromArgb(200, 30, 30)
        p.LeftEye = Color.FromArgb(20, 90, 170)
        p.Stimulus = Color.FromArgb(30, 140, 50)
        p.Series = {
            Color.FromArgb(200, 30, 30), Color.FromArgb(20, 90, 170), Color.FromArgb(30, 140, 50),
            Color.FromArgb(220, 110, 10), Color.FromArgb(120, 80, 170), Color.FromArgb(120, 70, 60)}
        Return p
    End Function

    ''' <summary>
    ''' Remove-then-Add replaces any earlier role. Only this control's BackColor changes now, and
    ''' its children pick up the role on the next Apply.
    ''' </summary>
    Public Shared Sub SetRole(ByVal c As Control, ByVal role As SurfaceRole)
        _roles.Remove(c)
        _roles.Add(c, New RoleBox() With {.Role = role})

        ' A Stimulus control keeps its own background, and ApplyOne later skips it and its whole
        ' subtree.
        If role = SurfaceRole.Stimulus Then Return
        Dim back As Color = BackFor(role)
        ' Roles that map to Color.Empty, such as Auto, leave BackColor unchanged.
        If Not back.IsEmpty Then c.BackColor = back
    End Sub

    Public Shared Function GetRole(ByVal c As Control) As SurfaceRole
        Dim b As RoleBox = Nothing
        If _roles.TryGetValue(c, b) Then Return b.Role
        ' A control that was never given a role reads as Auto and inherits from its parent.
        Return SurfaceRole.Auto
    End Function

    Public Shared Function BackFor(ByVal role As SurfaceRole) As Color
        Select Case role
            Case SurfaceRole.Canvas : Return _current.Canvas
            Case SurfaceRole.Surface : Return _current.Surface
            Case SurfaceRole.SurfaceAlt : Return _current.SurfaceAlt
            Case SurfaceRole.Panel : Return _current.Panel
            Case SurfaceRole.Nav : Return _current.NavBack
            Case SurfaceRole.Header : Return _current.HeaderBack
            ' Auto, Stimulus and any unlisted role map to Color.Empty, which most callers treat as
            ' "leave BackColor alone".
            Case Else : Return Color.Empty
        End Select
    End Function

    Public Shared Sub Apply(ByVal root As Control)
        If root Is Nothing Then Return
        ' Layout is suspended so the many colour changes do not trigger layout passes. Finally
        ' ensures layout resumes even if an ApplyTheme call throws, and ResumeLayout(True)
        ' performs any pending layout.
        root.SuspendLayout()
        Try
            ' A root with no role of its own gets Canvas if it is a Form and Surface otherwise.
            ' For example, Apply on an unassigned Panel treats it as Surface.
            ApplyOne(root, If(TypeOf root Is Form, SurfaceRole.Canvas, SurfaceRole.Surface))
        Finally
            root.ResumeLayout(True)
        End Try
        ' Invalidate(True) repaints the root and all its children, including owner-drawn ones
        ' whose colours change only when painted.
        root.Invalidate(True)
    End Sub

    Private Shared Sub ApplyOne(ByVal c As Control, ByVal inherited As SurfaceRole)
        Dim role As SurfaceRole = GetRole(c)

        ' Returning here leaves the control, its children and its context menu untouched.
        If role = SurfaceRole.Stimulus Then Return
        ' For example, an unassigned Label inside a panel set to Nav resolves to Nav, so it gets
        ' NavFore, or NavMuted if it is muted.
        If role = SurfaceRole.Auto Then role = inherited

        Dim p As Palette = _current
        Dim back As Color = BackFor(role)
        Dim isNav As Boolean = (role = SurfaceRole.Nav)
        ' Nav uses NavFore, Header uses HeaderFore, and every other role uses Ink.
        Dim fore As Color = If(isNav, p.NavFore,
                             If(role = SurfaceRole.Header, p.HeaderFore, p.Ink))

        ' IThemed is tested first, so a themed UserControl or Panel receives only its own
        ' ApplyTheme and not the generic container colours.
        If TypeOf c Is IThemed Then
            DirectCast(c, IThemed).ApplyTheme(p)
        ElseIf TypeOf c Is Form OrElse TypeOf c Is Panel OrElse TypeOf c Is TableLayoutPanel OrElse
               TypeOf c Is FlowLayoutPanel OrElse TypeOf c Is SplitContainer OrElse TypeOf c Is SplitterPanel OrElse
               TypeOf c Is UserControl OrElse TypeOf c Is GroupBox OrElse TypeOf c Is TabPage Then
            If Not back.IsEmpty Then c.BackColor = back
            c.ForeColor = fore
        ElseIf TypeOf c Is Label Then
            Dim lbl As Label = DirectCast(c, Label)
            ' Custom labels are skipped entirely, and transparent labels keep Transparent so their
            ' parent shows through.
            If Not LabelStyle.IsCustom(lbl) Then
                If lbl.BackColor <> Color.Transparent AndAlso Not back.IsEmpty Then lbl.BackColor = back
                ' Muted labels use NavMuted under Nav and Muted everywhere else, including Header.
                lbl.ForeColor = If(LabelStyle.IsMuted(lbl), If(isNav, p.NavMuted, p.Muted), fore)
            End If
        ElseIf TypeOf c Is TextBox OrElse TypeOf c Is RichTextBox OrElse TypeOf c Is NumericUpDown OrElse
               TypeOf c Is ListBox OrElse TypeOf c Is ComboBox OrElse TypeOf c Is DateTimePicker OrElse
               TypeOf c Is MaskedTextBox Then
            ' Input controls ignore the role and always use InputBack and Ink.
            c.BackColor = p.InputBack
            c.ForeColor = p.Ink
        ElseIf TypeOf c Is CheckBox OrElse TypeOf c Is RadioButton Then
            c.BackColor = If(back.IsEmpty, c.BackColor, back)
            c.ForeColor = fore
        ElseIf TypeOf c Is DataGridView Then
            ' Grids are only recoloured here, so the layout set by StyleGrid is kept.
            ColourGrid(DirectCast(c, DataGridView))
        ElseIf TypeOf c Is TreeView Then
            Dim tv As TreeView = DirectCast(c, TreeView)
            tv.BackColor = p.Surface
            tv.ForeColor = p.Ink
            tv.LineColor = p.Border
        ElseIf TypeOf c Is ListView Then
            c.BackColor = p.Surface
            c.ForeColor = p.Ink
        ElseIf TypeOf c Is ToolStrip Then
            Dim ts As ToolStrip = DirectCast(c, ToolStrip)
            ' A new renderer is assigned on every apply; its colour table reads the live palette.
            ts.Renderer = New ThemedToolStripRenderer()
            ts.BackColor = p.Surface
            ts.ForeColor = p.Ink
        ElseIf TypeOf c Is TabControl Then
            c.BackColor = back
        End If

        ' Children are walked for every control that is not IThemed, and for IThemed controls that
        ' opt in with ThemeChildren. Each child inherits this control's resolved role.
        If Not (TypeOf c Is IThemed) OrElse DirectCast(c, IThemed).ThemeChildren Then
            For Each child As Control In c.Controls
                ApplyOne(child, role)
            Next

            ' A ContextMenuStrip is not in Controls, so it is handled separately here and only its
            ' renderer is replaced.
            If c.ContextMenuStrip IsNot Nothing Then
                c.ContextMenuStrip.Renderer = New ThemedToolStripRenderer()
            End If
        End If
    End Sub

    ''' <summary>Applies the app-wide grid look and the live palette.</summary>
    Public Shared Sub StyleGrid(ByVal grid As DataGridView)
        grid.BorderStyle = BorderStyle.None
        grid.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        grid.RowHeadersVisible = False
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.AllowUserToResizeRows = False
        ' These settings give single, full-row selection with no user-added, deleted or resized
        ' rows.
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect

        grid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        ' The heights come from the grid's own Font, not the cell-style fonts set below. For
        ' example, a Font.Height of 17 gives 35-pixel headers and 33-pixel rows.
        grid.ColumnHeadersHeight = grid.Font.Height + 18
        grid.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
        ' Header visual styles must be off for the header cell style's BackColor to be used
        ' instead of the system style.
        grid.EnableHeadersVisualStyles = False
        With grid
            .ColumnHeadersDefaultCellStyle.Font = Fonts.Small
            .ColumnHeadersDefaultCellStyle.Padding = New Padding(8, 0, 0, 0)

            .DefaultCellStyle.Font = Fonts.Body
            .DefaultCellStyle.Padding = New Padding(8, 0, 4, 0)

            ' RowTemplate affects only rows added after this call; rows already present keep their
            ' height.
            .RowTemplate.Height = grid.Font.Height + 16
        End With

        ' Colours are applied last through the same routine that theme switches use.
        ColourGrid(grid)
    End Sub

    ''' <summary>Applies the live palette's DataGridView colours (also re-coloured automatically on a
    ''' theme switch).</summary>
    Public Shared Sub ColourGrid(ByVal grid As DataGridView)
        Dim p As Palette = _current
        grid.BackgroundColor = p.Surface
        grid.GridColor = p.GridLine
        With grid
            .ColumnHeadersDefaultCellStyle.BackColor = p.Surface
            .ColumnHeadersDefaultCellStyle.ForeColor = p.Muted
            ' The header selection colours equal the normal ones, so selecting cells never
            ' highlights the header.
            .ColumnHeadersDefaultCellStyle.SelectionBackColor = p.Surface
            .ColumnHeadersDefaultCellStyle.SelectionForeColor = p.Muted
            .DefaultCellStyle.ForeColor = p.Ink
            .DefaultCellStyle.BackColor = p.Surface
            .DefaultCellStyle.SelectionBackColor = p.PrimarySoft
            .DefaultCellStyle.SelectionForeColor = p.Ink
            ' Alternating rows use the same colour as normal rows, so the grid shows no striping.
            .AlternatingRowsDefaultCellStyle.BackColor = p.Surface
        End With
    End Sub
End Class
