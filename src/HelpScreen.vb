' Builds a two-column help screen, with a scrolling card of usage steps and hotkeys on the left
' and an about card holding a logo, version, company note and action links on the right. Most
' texts are given as localization keys to the Ui helpers. The version label is filled in code,
' both when the language changes and each time the screen is activated. The logo and every link
' hand their work to AppHost, which opens the web site, a folder or the update window.
Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' The help and about screen: how to use the program, its hotkeys and program information.
''' </summary>
Public Class HelpScreen
    Inherits ScreenBase

    Public Const MinerexUrl As String = "https://www.minerex-software-solutions.com/"

    ''' <summary>
    ''' Created with an empty key because RefreshTexts fills it from AppHost.VersionNumber rather
    ''' than from a translation.
    ''' </summary>
    Private ReadOnly _version As Label = Ui.Label("", False)

    Public Sub New()
        TitleKey = "help.title"
        SubtitleKey = "help.subtitle"

        Dim grid As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .BackColor = Color.Transparent
        }
        ' The two columns split the width 55/45 percent, and the single row takes the full height.
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 55))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 45))
        grid.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ' How to use
        Dim howCard As New Card With {.Dock = DockStyle.Fill}
        howCard.AutoScroll = True
        howCard.SetTitle("help.howCard")
        Dim howCol = Ui.Column(0)
        ' Both cards place their column at the same 16,40 offset inside the card.
        howCol.Location = New Point(16, 40)
        For Each k As String In New String() {"help.how1", "help.how2", "help.how3", "help.how4", "help.how5"}
            Dim l = Ui.Label(k, False)
            l.Margin = New Padding(0, 0, 0, 10)
            howCol.Controls.Add(l)
        Next
        howCol.Controls.Add(Ui.Label("help.hotkeys", True))
        howCard.Controls.Add(howCol)
        Fit.Column(howCard, howCol, 0)
        grid.Controls.Add(howCard, 0, 0)

        ' About
        Dim aboutCard As New Card With {.Dock = DockStyle.Fill}
        aboutCard.AutoScroll = True
        aboutCard.SetTitle("help.about")
        Dim aboutCol = Ui.Column(0)
        aboutCol.Location = New Point(16, 40)

        Dim logo = AppHost.LoadImageResource("MinerexLogo.png")
        ' The logo is optional. If loading fails, the picture box and its click handler are
        ' skipped and the version label becomes the first item in the column.
        If logo IsNot Nothing Then
            Dim pb As New PictureBox With {
                .Image = logo,
                .SizeMode = PictureBoxSizeMode.Zoom,
                .Size = New Size(200, 60),
                .Margin = New Padding(0, 0, 0, 12),
                .BackColor = Color.White,
                .Cursor = Cursors.Hand,
                .Padding = New Padding(6)
            }
            ' Clicking the logo opens the same address as the link button added below.
            AddHandler pb.Click, Sub() AppHost.OpenUrl(MinerexUrl)
            aboutCol.Controls.Add(pb)
        End If

        _version.Font = Fonts.Section
        aboutCol.Controls.Add(_version)
        aboutCol.Controls.Add(Ui.Label("help.company", True))
        Dim note = Ui.Label("help.note", True)
        note.Margin = New Padding(0, 12, 0, 16)
        aboutCol.Controls.Add(note)

        AddLink(aboutCol, "help.checkUpdates", Glyphs.Refresh,
                Sub() AppHost.ShowUpdateWindow(Nothing))
        AddLink(aboutCol, "help.minerex", Glyphs.Globe,
                Sub() AppHost.OpenUrl(MinerexUrl))
        AddLink(aboutCol, "help.settingsFolder", Glyphs.Folder,
                Sub() AppHost.OpenUrl(AppSettings.SettingsFolder))
        AddLink(aboutCol, "help.logs", Glyphs.Folder,
                Sub() AppHost.OpenUrl(Log.Folder))

        aboutCard.Controls.Add(aboutCol)
        Fit.Column(aboutCard, aboutCol, 0)
        grid.Controls.Add(aboutCard, 1, 0)

        Content.Controls.Add(grid)

        ' Ties RefreshTexts to language changes for this screen, so the version text is rebuilt
        ' alongside the keyed labels.
        Loc.OnChange(Me, AddressOf RefreshTexts)
    End Sub

    Private Shared Sub AddLink(col As FlowLayoutPanel, key As String,
                               glyph As String, action As Action)
        Dim b = ModernButton.Create(key, ButtonKind.Ghost, glyph)
        b.Margin = New Padding(0, 0, 0, 6)
        ' The lambda discards the sender and event arguments and runs the parameterless action.
        AddHandler b.Click, Sub() action()
        col.Controls.Add(b)
    End Sub

    Private Sub RefreshTexts()
        ' Rebuilt on every call, so the label always shows the current AppHost.VersionNumber after
        ' the fixed product name.
        _version.Text = $"PC Sunscreen {AppHost.VersionNumber}"
    End Sub

    Public Overrides Sub OnActivated()
        ' Base activation runs first, and the version text is then refreshed.
        MyBase.OnActivated()
        RefreshTexts()
    End Sub
End Class
