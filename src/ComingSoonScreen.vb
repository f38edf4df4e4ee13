''' <summary>Temporary placeholder until the real screen arrives.</summary>
Public Class ComingSoonScreen : Inherits ScreenBase

    Public Sub New(screenTitleKey As String)
        TitleKey = screenTitleKey
        ' The card is docked to the top at a fixed height of 120 pixels, and the message wraps at
        ' 700 pixels wide.
        Dim card As New Card With {.Dock = DockStyle.Top, .Height = 120}
        Dim msg = Ui.Label("common.comingSoon")
        msg.Location = New Point(20, 20) : msg.MaximumSize = New Size(700, 0)
        card.Controls.Add(msg)
        Content.Controls.Add(card)
    End Sub
End Class
