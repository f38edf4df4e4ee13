Partial Class PublishUpdateDialog
    Inherits DialogBase

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _tip.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private ReadOnly txtUrl As New TextField(False)
    Private ReadOnly lblServer As New Label
    Private ReadOnly txtSolution As New TextField(False)
    Private ReadOnly txtVersion As New TextField(False)
    Private ReadOnly txtNotes As New TextField(True)
    Private ReadOnly txtOutput As New TextField(False)
    Private ReadOnly txtLog As New TextBox With {
        .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both,
        .WordWrap = False, .Font = New Font("Consolas", 8.5F), .BorderStyle = BorderStyle.None,
        .Dock = DockStyle.Fill
        }
    Private ReadOnly btnBuild As ModernButton
    Private ReadOnly btnExisting As ModernButton
    Private ReadOnly btnClose As ModernButton
    ReadOnly _tip As New ToolTip With {.AutoPopDelay = 15000}

End Class
