' Provides a fixed-size modal form shell with a themed header for title and subtitle, a scrollable
' body that subclasses fill, and a right-aligned button footer. The constructor builds the regions
' at unscaled pixel sizes, and OnLoad scales the whole tree once and applies the theme. Subclasses
' fill the header through SetTitle or SetTitleText and add buttons through the footer helpers.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.VisualStyles

''' <summary>Base form for the modern dialog window shell.</summary>
''' <remarks>Header, body and footer regions give every modern dialog the same
''' proportions and spacing. The shell uses the app icon.</remarks>
Public Class DialogBase
    Inherits Form


    Protected ReadOnly Header As New Panel()
    Protected ReadOnly Body As New Panel()
    Protected ReadOnly Footer As New FlowLayoutPanel()
    Protected ReadOnly TitleLabel As New Label()
    Protected ReadOnly SubtitleLabel As New Label()

    Public Sub New()
        SuspendLayout()
        ' Framework auto-scaling is off; sizes are scaled by Dpi.ScaleOnce in OnLoad instead.
        AutoScaleMode = Windows.Forms.AutoScaleMode.None
        Font = Fonts.Body
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        KeyPreview = True
        Icon = AppHost.AppIcon

        Header.Dock = DockStyle.Top
        Header.Height = 76
        Header.Padding = New Padding(28, 20, 28, 0)
        ThemeManager.SetRole(Header, SurfaceRole.Surface)
        TitleLabel.AutoSize = True
        TitleLabel.Font = Fonts.Title
        TitleLabel.Location = New Point(26, 16)
        SubtitleLabel.AutoSize = True
        SubtitleLabel.Font = Fonts.Small
        SubtitleLabel.Location = New Point(28, 50)
        LabelStyle.SetMuted(SubtitleLabel)
        Header.Controls.Add(TitleLabel)
        Header.Controls.Add(SubtitleLabel)

        Footer.Dock = DockStyle.Bottom
        Footer.Height = 68
        Footer.FlowDirection = FlowDirection.RightToLeft
        Footer.Padding = New Padding(28, 16, 20, 16)
        ThemeManager.SetRole(Footer, SurfaceRole.SurfaceAlt)
        ' Draws a one-pixel divider along the footer's top edge in the current theme's border
        ' colour on every repaint.
        AddHandler Footer.Paint, Sub(s, e)
                                     Using p = New Pen(ThemeManager.Current.Border)
                                         e.Graphics.DrawLine(p, 0, 0, Footer.Width, 0)
                                     End Using
                                 End Sub

        Body.Dock = DockStyle.Fill
        Body.Padding = New Padding(28, 4, 28, 16)
        Body.AutoScroll = True
        ThemeManager.SetRole(Body, SurfaceRole.Surface)

        ' Docking is resolved from the last control added back to the first, so Header and Footer
        ' claim their edges before the Fill body takes the space between them; adding Body last
        ' would let it cover the other regions.
        Controls.Add(Body)
        Controls.Add(Footer)
        Controls.Add(Header)
        ThemeManager.SetRole(Me, SurfaceRole.Surface)
        ResumeLayout(False)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        ' Scaling and theming run before MyBase.OnLoad, so handlers of the Load event already see
        ' the final sizes and colours.
        Dpi.ScaleOnce(Me)
        ThemeManager.Apply(Me)
        MyBase.OnLoad(e)
    End Sub

    ''' <summary>Set the title and subtitle from localization resource keys; both
    ''' re-translate when the language changes.</summary>
    Protected Sub SetTitle(titleKey As String, Optional subtitleKey As String = "")
        Loc.OnChange(Me, Sub()
                             Text = Loc.T(titleKey)
                             TitleLabel.Text = Text
                             SubtitleLabel.Text = If(subtitleKey = "", "", Loc.T(subtitleKey))
                         End Sub)
        ' Without a subtitle the header shrinks from 76 to 64 pixels, scaled for the header's DPI.
        SubtitleLabel.Visible = subtitleKey <> ""
        If subtitleKey = "" Then Header.Height = Dpi.Px(Header, 64)
    End Sub

    Protected Sub SetSubtitleText(text As String)
        SubtitleLabel.Text = text
        SubtitleLabel.Visible = text <> ""
        ' Empty text gives a header of 64 scaled pixels; any other text gives 76.
        Header.Height = Dpi.Px(Header, If(text = "", 64, 76))
    End Sub

    ''' <summary>Set fixed title and subtitle text.</summary>
    Protected Sub SetTitleText(title As String, Optional subtitle As String = "")
        Text = title
        TitleLabel.Text = title
        SetSubtitleText(subtitle)
    End Sub

    ''' <summary>
    ''' Takes literal text rather than a resource key; the 8-pixel left margin spaces each button
    ''' from its neighbour.
    ''' </summary>
    Protected Function AddFooterButtonText(text As String, kind As ButtonKind, Optional icon As String = "") As ModernButton
        Dim button As New ModernButton With {
            .Kind = kind,
            .IconGlyph = icon,
            .AutoSize = True,
            .Text = text,
            .Margin = New Padding(8, 0, 0, 0)
        }
        Footer.Controls.Add(button)
        Return button
    End Function

    Protected Function AddFooterButton(key As String, kind As ButtonKind, Optional icon As String = "") As ModernButton
        Dim button = ModernButton.Create(key, kind, icon)
        button.Margin = New Padding(8, 0, 0, 0)
        Footer.Controls.Add(button)
        Return button
    End Function

    Protected Shared Function NewGrid(columns As Integer) As TableLayoutPanel
        Dim grid As New TableLayoutPanel With {
            .ColumnCount = columns,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Dock = DockStyle.Top,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        ' Each column gets an equal percentage share; with three columns each is 100 / 3, about
        ' 33.3 percent.
        For i = 0 To columns - 1
            grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F / columns))
        Next
        Return grid
    End Function
End Class
