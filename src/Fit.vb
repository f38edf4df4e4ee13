''' <summary>
''' Helpers that keep the Settings pages' cards fitting the width the window
''' gives them, at any DPI. Everything is measured in live pixels, so nothing
''' hard-codes a width. As the available space shrinks, fixed-width controls
''' give up width down to a minimum rather than overflowing, and auto-sized
''' labels take a MaximumSize so their text wraps instead of pushing the card
''' wider.
''' </summary>
Public NotInheritable Class Fit

    ''' <summary>
    ''' Shared members only; the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ' The designer width of each fixed-width control (its width the first time
    ' it is seen), so a control reclaims space as the window grows again and is
    ' never stretched past what the designer intended.
    Private Shared ReadOnly _designed As New System.Runtime.CompilerServices.ConditionalWeakTable(Of Control, Object)

    ''' <summary>
    ''' Feed the card's actual inner width (minus a margin) to every child of
    ''' <paramref name="column"/>, so wrapping labels and fixed-width controls
    ''' trim to fit once the window is narrower than the design. Runs now and
    ''' whenever the card is resized or laid out.
    ''' </summary>
    ''' <param name="card">The scrollable card panel.</param>
    ''' <param name="column">The fill-docked inner content column.</param>
    ''' <param name="maxWidth">Optional ceiling for the column width, in design pixels.</param>
    Public Shared Sub Column(card As Control, column As Control, Optional maxWidth As Integer = 0)
        ' Each call adds handlers that are never removed, so it is meant to run once per card; a
        ' second call would fit twice on every resize.
        Dim reflow As System.Action = Sub()
                                          ' A vertically-scrolling card shows a scrollbar that eats
                                          ' into its client width, so reserve it while it is visible.
                                          Dim sb As Integer = If(TypeOf card Is ScrollableControl AndAlso CType(card, ScrollableControl).VerticalScroll.Visible, SystemInformation.VerticalScrollBarWidth, 0)
                                          ' For example, a 600-pixel client width, the column at
                                          ' 12, right padding 12, a 17-pixel scrollbar and a
                                          ' 6-pixel margin leave 600 - 12 - 12 - 17 - 6 = 553.
                                          Dim full As Integer = card.ClientSize.Width - column.Left - card.Padding.Right - sb - Dpi.Px(card, 4)
                                          ' A cap is a design measure, so convert it.
                                          If maxWidth > 0 Then full = Math.Min(full, Dpi.Px(card, maxWidth))
                                          ' Only on a scaled display, and only when there is room
                                          ' enough to be worth fitting: at 96 DPI the column is left
                                          ' exactly as designed.
                                          If Dpi.IsScaled(card) AndAlso full >= Dpi.Px(card, 80) Then FitChildren(column, full)
                                      End Sub
        ' Fit again whenever the card is resized or lays itself out.
        AddHandler card.Resize, Sub() reflow()
        ' Only layouts of the card itself refit. Layouts raised on account of a child, including
        ' those the fit causes by resizing children, are ignored.
        AddHandler card.Layout, Sub(s As Object, e As LayoutEventArgs)
                                    If e.AffectedControl Is card Then reflow()
                                End Sub
        ' Fit once now, before any resize or layout has happened.
        reflow()
    End Sub

    ' Auto-sized labels get their width capped at the remaining space so their
    ' text wraps. Layout panels pass the width on to their own children.
    ' Fixed-width children give up width as the space shrinks, down to a
    ' minimum, and take it back up to their design width as it grows.
    Private Shared Sub FitChildren(parent As Control, avail As Integer)
        ' Only layout panels are descended into; any other container is sized as a single
        ' fixed-width control.
        For Each c As Control In parent.Controls
            ' Every child is given the card's available inner width, minus its
            ' own margin.
            Dim childAvail = avail - c.Margin.Horizontal
            Dim lbl = TryCast(c, Label)
            If lbl IsNot Nothing Then
                ' Height 0 leaves the height unbounded, so the label grows downward. The 40-pixel
                ' floor is not DPI-scaled, and labels that are not auto-sized are left alone.
                If lbl.AutoSize Then lbl.MaximumSize = New Size(Math.Max(40, childAvail), 0)
            ElseIf TypeOf c Is FlowLayoutPanel OrElse TypeOf c Is TableLayoutPanel Then
                FitChildren(c, childAvail - c.Padding.Horizontal)
            Else
                ' A fixed-width control keeps its design width whenever the
                ' card has that much room, and shrinks only when the card is
                ' narrower than the design, never below its minimum.
                Dim v As Object = Nothing
                ' The first width seen becomes the design width, so a control should not be
                ' resized before its first fit. The width is stored boxed, because the table's
                ' values must be reference types.
                If Not _designed.TryGetValue(c, v) Then
                    v = c.Width
                    _designed.Add(c, v)
                End If
                Dim design = CInt(v)
                ' Design 300 with 220 available gives 220, and with 500 available gives 300. With
                ' less room than the minimum the control stays at the minimum, but never wider than
                ' its design, so a control designed narrower than the minimum keeps its design width.
                Dim target = Math.Min(design, Math.Max(Dpi.Px(c, 60), childAvail))
                ' An auto-sized control sizes itself, so it is left alone.
                If c.Width <> target AndAlso Not c.AutoSize Then c.Width = target
            End If
        Next
    End Sub

    ''' <summary>
    ''' Keep one column of a table from overflowing horizontally: cap the
    ''' wrapping labels in that column to the width the table gives the
    ''' column, so their text wraps onto further lines (letting the table grow
    ''' downward) rather than widening the table. When the column grows again
    ''' the cap grows with it.
    ''' </summary>
    Public Shared Sub TableColumn(table As TableLayoutPanel, columnIndex As Integer, ParamArray labels As Label())
        Dim reflow As System.Action = Sub()
                                          ' At 96 DPI the table is left exactly as designed.
                                          If Not Dpi.IsScaled(table) Then Return
                                          Dim widths = table.GetColumnWidths()
                                          If columnIndex >= widths.Length Then Return
                                          For Each lbl In labels
                                              ' A label wrapped in an inner panel also loses that
                                              ' panel's padding and margin.
                                              Dim parent = lbl.Parent
                                              ' Each label must already have a parent when this
                                              ' runs.
                                              Dim indent = If(parent Is table, 0, parent.Padding.Horizontal + parent.Margin.Horizontal)
                                              ' For example, a 300-pixel column, a 6-pixel label
                                              ' margin, an inner panel with 8 padding and 6
                                              ' margin, and a 6-pixel allowance leave 300 - 6 - 14
                                              ' - 6 = 274.
                                              Dim usable = widths(columnIndex) - lbl.Margin.Horizontal - indent - Dpi.Px(table, 4)
                                              ' At or below the floor the previous MaximumSize
                                              ' stays in place.
                                              If usable > Dpi.Px(table, 40) Then lbl.MaximumSize = New Size(usable, 0)
                                          Next
                                      End Sub
        ' Fit again whenever the table is resized or lays itself out.
        AddHandler table.Resize, Sub() reflow()
        ' Unlike Column, every layout of the table refits, whatever control it was raised for.
        AddHandler table.Layout, Sub(s As Object, e As LayoutEventArgs) reflow()
        reflow()
    End Sub
End Class
