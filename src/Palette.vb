' Holds one complete set of interface colours as plain read-write properties, grouped by role,
' with no logic tying any of them together, so whoever builds an instance must fill every value.
Option Strict On

Imports System.Drawing

Public NotInheritable Class Palette
    ''' <summary>
    ''' Mode and IsDark are stored separately; nothing here keeps IsDark consistent with Mode, so
    ''' setting one means setting the other too.
    ''' </summary>
    Public Property Mode As ThemeMode
    Public Property IsDark As Boolean

    ''' <summary>
    ''' Any colour left unset keeps the structure's default, Color.Empty, rather than a visible
    ''' colour.
    ''' </summary>
    Public Property Canvas As Color
    Public Property Surface As Color
    Public Property SurfaceAlt As Color
    Public Property Panel As Color
    Public Property InputBack As Color

    Public Property Ink As Color
    Public Property Muted As Color
    Public Property Disabled As Color

    Public Property Border As Color
    Public Property GridLine As Color

    Public Property Primary As Color
    Public Property PrimaryHover As Color
    Public Property PrimaryPressed As Color
    Public Property PrimarySoft As Color
    Public Property OnPrimary As Color

    Public Property NavBack As Color
    Public Property NavFore As Color
    Public Property NavMuted As Color
    Public Property NavSelected As Color
    Public Property HeaderBack As Color
    Public Property HeaderFore As Color

    Public Property Danger As Color
    Public Property DangerSoft As Color
    Public Property Success As Color
    Public Property SuccessSoft As Color
    Public Property Warning As Color
    Public Property WarningSoft As Color

    Public Property ChartBack As Color
    Public Property ChartFore As Color
    Public Property ChartGrid As Color

    Public Property RightEye As Color
    Public Property LeftEye As Color
    Public Property Stimulus As Color
    ''' <summary>
    ''' Series starts as Nothing rather than an empty array, and its length is not fixed here, so
    ''' readers must handle both.
    ''' </summary>
    Public Property Series As Color()
End Class
