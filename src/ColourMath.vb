' Holds the default day and night tint colours and strengths, the preset palettes offered for
' each, and small colour conversions. The Tint structure pairs a colour with a strength. All
' members are shared, and the private constructor prevents instances.
Option Strict On
Option Explicit On

Public NotInheritable Class ColourMath

    Public Const DefaultDayStrength = 6
    Public Const DefaultNightStrength = 20

    Public Shared ReadOnly DefaultDayColour As Drawing.Color = Drawing.Color.FromArgb(63, 114, 240)
    Public Shared ReadOnly DefaultNightColour As Drawing.Color = Drawing.Color.FromArgb(165, 46, 0)

    ''' <summary>
    ''' Index 0 of each palette is the default colour, so choosing the first preset restores the
    ''' default.
    ''' </summary>
    Public Shared ReadOnly DayColours As Drawing.Color() =
        {
            DefaultDayColour,
            Drawing.Color.FromArgb(96, 160, 255),
            Drawing.Color.FromArgb(&H8C, &HC8, &HFF),
            Drawing.Color.FromArgb(&HB4, &HDC, &HFF),
            Drawing.Color.FromArgb(&HC8, &HE6, &HF0),
            Drawing.Color.FromArgb(&HFF, &HFA, &HEB),
            Drawing.Color.FromArgb(&H80, &H80, &H80)
        }

    Public Shared ReadOnly NightColours As Drawing.Color() =
        {
            DefaultNightColour,
            Drawing.Color.FromArgb(&HFF, &H93, &H29),
            Drawing.Color.FromArgb(255, 120, 0),
            Drawing.Color.FromArgb(230, 80, 0),
            Drawing.Color.FromArgb(200, 40, 0),
            Drawing.Color.FromArgb(150, 0, 0),
            Drawing.Color.FromArgb(&HFF, &HBE, &H5A)
        }

    Private Sub New()
    End Sub

    Public Shared Function TextOn(back As Drawing.Color) As Drawing.Color
        ' Uses the Rec. 601 luma weights against a threshold of half of 255. For example, grey
        ' 128,128,128 gives 128 > 127.5, so the text is black.
        Dim luminance = back.R * 0.299 + back.G * 0.587 + back.B * 0.114
        Return If(luminance > 127.5, Drawing.Color.Black, Drawing.Color.White)
    End Function

    Public Shared Function FromVb(value As Long) As Drawing.Color
        ' The packed value holds red in the low byte and blue in bits 16 to 23, and higher bits
        ' are masked away. For example, &HFF gives pure red and &HFF0000 gives pure blue.
        Dim bgr = CInt(value And &HFFFFFFL)
        Return Drawing.Color.FromArgb(bgr And &HFF, (bgr >> 8) And &HFF, (bgr >> 16) And &HFF)
    End Function

    Public Shared Function ToHex(c As Drawing.Color) As String
        ' Alpha is dropped, and each component becomes two uppercase hex digits, so 255,0,16 gives
        ' #FF0010.
        Return $"#{c.R:X2}{c.G:X2}{c.B:X2}"
    End Function

End Class

Public Structure Tint
    Public Colour As Drawing.Color
    Public Strength As Double

    Public Sub New(colour As Drawing.Color, strength As Double)
        Me.Colour = colour
        Me.Strength = strength
    End Sub
    Public ReadOnly Property Percent As Integer
        Get
            ' CInt rounds to the nearest whole number with ties to even, so 12.5 gives 12 and 13.5
            ' gives 14.
            Return CInt(Me.Strength)
        End Get
    End Property
End Structure
