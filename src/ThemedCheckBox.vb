''' <summary>
''' A check box in the program's body font, with its text bound to a key. ThemeManager colours it.
''' </summary>
Public Class ThemedCheckBox
    Inherits CheckBox

    Public Sub New()
        AutoSize = True
        Font = Fonts.Body
    End Sub

    Public Shared Function Create(key As String) As ThemedCheckBox
        Dim box As New ThemedCheckBox()
        Loc.Bind(box, key)
        Return box
    End Function
End Class
