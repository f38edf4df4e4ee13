''' <summary>
''' Contract for controls that take a Palette through ApplyTheme and report ThemeChildren.
''' </summary>
Public Interface IThemed
    Sub ApplyTheme(p As Palette)
    ReadOnly Property ThemeChildren As Boolean
End Interface
