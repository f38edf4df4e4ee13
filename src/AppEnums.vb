''' <summary>
''' Integer-backed option sets for interface language, button style, status chip, surface role,
''' colour theme and toast kind, each numbered explicitly from zero.
''' </summary>
Public Enum AppLanguage As Integer
    English = 0
    French = 1
    Spanish = 2
    German = 3
    Italian = 4
End Enum

Public Enum ButtonKind As Integer
    Primary = 0
    Secondary = 1
    Ghost = 2
    Danger = 3
    OnDark = 4
    Success = 5
End Enum

Public Enum ChipState As Integer
    Neutral = 0
    Good = 1
    Warning = 2
    Bad = 3
    Busy = 4
End Enum

Public Enum SurfaceRole As Integer
    ''' <summary>
    ''' Because it is zero, Auto is what an unset SurfaceRole field or variable holds.
    ''' </summary>
    Auto = 0
    Canvas = 1
    Surface = 2
    SurfaceAlt = 3
    Panel = 4
    Nav = 5
    Header = 6
    Stimulus = 7
End Enum

Public Enum ThemeMode As Integer
    Light = 0
    Dark = 1
    Blue = 2
End Enum

Public Enum ToastKind As Integer
    Info = 0
    Success = 1
    Warning = 2
    [Error] = 3
End Enum
