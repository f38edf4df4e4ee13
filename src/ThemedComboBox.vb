''' <summary>
''' A drop-down list in the flat look of the other inputs. ThemeManager colours it with InputBack
''' and Ink.
''' </summary>
Public Class ThemedComboBox
    Inherits ComboBox

    Public Sub New()
        DropDownStyle = ComboBoxStyle.DropDownList
        FlatStyle = FlatStyle.Flat
        Font = Fonts.Body
    End Sub
End Class
