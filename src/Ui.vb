' Factories for uniformly styled labels, layout panels and inputs.
Public NotInheritable Class Ui

    ''' <summary>
    ''' Private constructor, so the class is used only through its shared factories.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Muted labels use the small font and take their colour from LabelStyle.SetMuted; others get
    ''' the palette's Ink, read once at creation.
    ''' </summary>
    Public Shared Function Label(key As String, Optional muted As Boolean = False) As Label
        Dim l = New Label() With {
            .AutoSize = True,
            .Font = If(muted, Fonts.Small, Fonts.Body),
            .Margin = New Padding(0, 0, 0, 4),
            .BackColor = Color.Transparent
        }
        ' An empty key skips localisation, leaving Text for the caller to set.
        If key <> "" Then Loc.Bind(l, key)
        If muted Then LabelStyle.SetMuted(l) Else l.ForeColor = ThemeManager.Current.Ink
        Return l
    End Function

    ''' <summary>
    ''' Section headings get extra space above and below to split groups of fields.
    ''' </summary>
    Public Shared Function Section(key As String) As Label
        Dim l = New Label() With {
            .AutoSize = True,
            .Font = Fonts.Section,
            .ForeColor = ThemeManager.Current.Ink,
            .Margin = New Padding(0, 6, 0, 10),
            .BackColor = Color.Transparent
        }
        If key <> "" Then Loc.Bind(l, key)
        Return l
    End Function

    ''' <summary>
    ''' Same tight bottom margin as Label but with the larger Title font and Ink colour.
    ''' </summary>
    Public Shared Function Title(key As String) As Label
        Dim l = New Label() With {
            .AutoSize = True,
            .Font = Fonts.Title,
            .ForeColor = ThemeManager.Current.Ink,
            .Margin = New Padding(0, 0, 0, 4),
            .BackColor = Color.Transparent
        }
        If key <> "" Then Loc.Bind(l, key)
        Return l
    End Function

    ''' <summary>
    ''' Stack puts a muted caption above the field in a one-column stack. A width of 0 keeps the
    ''' field's own width.
    ''' </summary>
    Public Shared Function Stack(labelKey As String, field As Control, Optional width As Integer = 0) As Control
        ' A top-down flow, not a table: Mono's table reports the width on offer as its preferred
        ' width, which pushed the next stack in a row out of view.
        Dim panel = New FlowLayoutPanel() With {
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Margin = New Padding(0, 0, 16, 4),
            .BackColor = Color.Transparent
        }
        ' A width of 0 or below leaves the field untouched.
        If width > 0 Then field.Width = width
        ' Added first, so the top-down flow places the caption above the field; with an empty key
        ' the caption stays blank.
        panel.Controls.Add(Label(labelKey, True))
        panel.Controls.Add(field)
        Return panel
    End Function

    ''' <summary>
    ''' Padding applies on all four sides, and zero margin lets columns nest without extra gaps.
    ''' </summary>
    Public Shared Function Column(Optional padding As Integer = 0) As FlowLayoutPanel
        Return New FlowLayoutPanel() With {
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Padding = New Padding(padding),
            .Margin = New Padding(0),
            .BackColor = Color.Transparent
        }
    End Function

    ''' <summary>
    ''' With wrap False children stay on one line; the 8-pixel bottom margin spaces stacked rows.
    ''' </summary>
    Public Shared Function Row(Optional wrap As Boolean = False) As FlowLayoutPanel
        Return New FlowLayoutPanel() With {
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = wrap,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Margin = New Padding(0, 0, 0, 8),
            .BackColor = Color.Transparent
        }
    End Function

    ''' <summary>
    ''' A 1-pixel wide, 28-high vertical rule with asymmetric side margins for use between items in
    ''' a row.
    ''' </summary>
    Public Shared Function Separator() As Control
        Dim line = New Panel() With {
            .Width = 1,
            .Height = 28,
            .Margin = New Padding(6, 4, 14, 0)
        }
        ' The colour is read from ThemeManager.Current on every paint instead of being set as
        ' BackColor, so a theme change shows on the next repaint.
        AddHandler line.Paint, Sub(o, e) e.Graphics.Clear(ThemeManager.Current.Border)
        Return line
    End Function

    ''' <summary>
    ''' Back and fore colours are copied from the current palette at creation.
    ''' </summary>
    Public Shared Function NumberBox(min As Decimal, max As Decimal, value As Decimal, Optional decimals As Integer = 0,
                                     Optional width As Integer = 90) As NumericUpDown
        Dim n = New NumericUpDown() With {
            .Minimum = min,
            .Maximum = max,
            .DecimalPlaces = decimals,
            .Width = width,
            .BorderStyle = BorderStyle.FixedSingle,
            .Font = Fonts.Body,
            .Margin = New Padding(0, 0, 0, 12),
            .BackColor = ThemeManager.Current.InputBack,
            .ForeColor = ThemeManager.Current.Ink
        }
        ' Value is clamped into min..max because NumericUpDown throws for out-of-range values; for
        ' example min 0, max 10 and value 15 set 10.
        n.Value = Math.Max(min, Math.Min(max, value))
        Return n
    End Function

End Class
