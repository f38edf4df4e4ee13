''' <summary>
''' The shared screen shell: an optional header (title, sub-copy and
''' right-aligned actions) and the Content panel that the screen fills.
''' </summary>
Public Class ScreenBase : Inherits UserControl

    Public Property TitleKey As String = ""
    Public Property SubtitleKey As String = ""
    ''' <summary>
    ''' Screens add their own controls to Content. HeaderBar and HeaderActions are protected so that
    ''' screens can extend the header.
    ''' </summary>
    Protected ReadOnly Content As New Panel
    Protected ReadOnly HeaderBar As New Panel
    Protected ReadOnly HeaderActions As New FlowLayoutPanel
    Private ReadOnly _title As New Label()
    Private ReadOnly _subtitle As New Label()

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        Dock = DockStyle.Fill
        Font = Fonts.Body
        Padding = New Padding(24, 18, 24, 18)
        ThemeManager.SetRole(Me, SurfaceRole.Canvas)

        HeaderBar.Dock = DockStyle.Top
        HeaderBar.Height = 64
        HeaderBar.BackColor = Color.Transparent

        _title.AutoSize = True
        _title.Font = Fonts.Title
        _title.Location = New Point(0, 2)
        _subtitle.AutoSize = True
        _subtitle.Font = Fonts.Small
        _subtitle.Location = New Point(2, 36)
        LabelStyle.SetMuted(_subtitle)
        HeaderActions.Dock = DockStyle.Right
        HeaderActions.AutoSize = True
        HeaderActions.WrapContents = False
        ' With right-to-left flow and right docking, the first button added sits at the far right
        ' and each later button goes to its left.
        HeaderActions.FlowDirection = FlowDirection.RightToLeft
        HeaderActions.Padding = New Padding(0, 8, 0, 0)
        HeaderActions.BackColor = Color.Transparent
        HeaderBar.Controls.Add(HeaderActions)
        HeaderBar.Controls.Add(_title)
        HeaderBar.Controls.Add(_subtitle)

        Content.Dock = DockStyle.Fill
        Content.BackColor = Color.Transparent
        ' Content is added before HeaderBar, so the header docked at the top is laid out first and
        ' Content fills the space below it.
        Controls.Add(Content)
        Controls.Add(HeaderBar)
        Loc.OnChange(Me, AddressOf RefreshTitle)
    End Sub

    Protected Sub RefreshTitle()
        ' An empty key gives empty text without calling Loc.T, and the subtitle is hidden when it
        ' has no key.
        _title.Text = If(TitleKey = "", "", Loc.T(TitleKey))
        _subtitle.Text = If(SubtitleKey = "", "", Loc.T(SubtitleKey))
        _subtitle.Visible = SubtitleKey <> ""
    End Sub

    ''' <summary>
    ''' This sets text that is not translated. The next RefreshTitle, which runs on activation,
    ''' replaces it with the text for SubtitleKey.
    ''' </summary>
    Protected Sub SetSubtitleText(text As String)
        _subtitle.Text = text
        _subtitle.Visible = text <> ""
    End Sub

    Protected Function AddHeaderButton(key As String, kind As ButtonKind, Optional icon As String = "") As ModernButton
        Dim b = ModernButton.Create(key, kind, icon)
        b.Margin = New Padding(8, 0, 0, 0)
        HeaderActions.Controls.Add(b)
        Return b
    End Function

    Public Overridable Sub OnActivated()
        RefreshTitle()
    End Sub

    ''' <summary>Gate before leaving the screen - override to forbid it.</summary>
    Public Overridable Function CanLeave() As Boolean
        Return True
    End Function

    Public Overridable Sub OnDeactivated()
    End Sub
End Class
