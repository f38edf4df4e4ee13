' Holds one screen's day and night tint colours and strengths, plus an enabled flag and bounds,
' with copy, reset and range-clamping helpers.
Option Strict On
Option Explicit On
Imports System.Drawing

Public Class ScreenTint
    Public Property DayColour() As Color = ColourMath.DefaultDayColour
    Public Property DayStrength() As Integer = ColourMath.DefaultDayStrength
    Public Property NightColour() As Color = ColourMath.DefaultNightColour
    Public Property NightStrength() As Integer = ColourMath.DefaultNightStrength
    Public Property Enabled() As Boolean = True
    Public Property Bounds() As Rectangle = Rectangle.Empty

    Public Function Clone() As ScreenTint
        ' Every property is a value type, so the shallow copy shares no state with the original.
        Return DirectCast(Me.MemberwiseClone(), ScreenTint)
    End Function

    Public Sub CopyColoursFrom(ByVal other As ScreenTint)
        DayColour = other.DayColour
        DayStrength = other.DayStrength
        NightColour = other.NightColour
        NightStrength = other.NightStrength
    End Sub

    Public Sub ResetColours()
        ' Only colours and strengths are reset; Enabled and Bounds keep their values.
        CopyColoursFrom(New ScreenTint())
    End Sub

    Friend Sub Clamp()
        DayStrength = Math.Max(0, Math.Min(AppSettings.MaxStrength, DayStrength))
        NightStrength = Math.Max(0, Math.Min(AppSettings.MaxStrength, NightStrength))
        ' Empty colours are replaced before alpha is forced to 255, since Color.Empty has alpha 0
        ' and zero channels and would otherwise turn into opaque black.
        If DayColour.IsEmpty Then DayColour = ColourMath.DefaultDayColour
        If NightColour.IsEmpty Then NightColour = ColourMath.DefaultNightColour
        DayColour = Color.FromArgb(255, DayColour)
        NightColour = Color.FromArgb(255, NightColour)
    End Sub
End Class
