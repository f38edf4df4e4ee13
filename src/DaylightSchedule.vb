' Models a day as minutes on a 1440-minute clock with four phases: evening runs from the evening
' start to bedtime, night from bedtime to wake (its last morning minutes form a ramp), and day
' from wake back to evening. Wrap and Arc do the modular arithmetic, so spans that cross midnight
' measure correctly. PhaseAt places a minute in a phase, TintAt blends colours from that, and the
' ByRef editors change the three times while capping the evening and sleep lengths.
Option Strict On
Option Explicit On

Public NotInheritable Class DaylightSchedule
    Public Const MinutesPerDay As Integer = 1440
    Public Const MaxEvening As Integer = 360
    Public Const MaxSleep As Integer = 720
    Public Const DefaultEvening As Integer = 1020
    Public Const DefaultBedtime As Integer = 1320
    Public Const DefaultWake As Integer = 360
    Public Const DefaultMorning As Integer = 60

    Public Shared ReadOnly MorningChoices() As Integer = {0, 30, 60, 90, 120}

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Mod keeps the sign of the dividend, so a negative result needs one day added: -30 Mod 1440
    ''' is -30, which becomes 1410.
    ''' </summary>
    Public Shared Function Wrap(ByVal minutes As Double) As Double
        Dim w As Double = minutes Mod MinutesPerDay
        If w < 0 Then w += MinutesPerDay
        Return w
    End Function

    Public Shared Function Wrap(ByVal minutes As Integer) As Integer
        Return CInt(Math.Round(Wrap(CDbl(minutes))))
    End Function

    ''' <summary>
    ''' Forward distance on the clock from a to b, in [0, 1440); Arc(1320, 360) is 480 because the
    ''' span crosses midnight, and Arc(a, a) is 0.
    ''' </summary>
    Public Shared Function Arc(ByVal a As Double, ByVal b As Double) As Double
        Return Wrap(b - a)
    End Function

    Public Shared Function MinuteOfDay(ByVal t As Date) As Double
        Return (t.Hour * 60 + t.Minute) + t.Second / 60.0 + t.Millisecond / 60000.0
    End Function

    Public Shared Function FormatTime(ByVal minutes As Integer) As String
        Dim m As Integer = Wrap(minutes)
        Return $"{m \ 60:00}:{m Mod 60:00}"
    End Function

    Public Shared Function FormatDuration(ByVal minutes As Integer) As String
        Dim hours = minutes \ 60
        Dim mins = minutes Mod 60
        If hours = 0 Then Return Loc.F("time.minutes", mins)
        If mins = 0 Then Return Loc.F("time.hours", hours)
        Return Loc.F("time.hoursMinutes", hours, mins)
    End Function

    ''' <summary>
    ''' With evening 1020, bedtime 1320, wake 360 and morning 60, eveningLen is 300, nightLen 480,
    ''' ramp 60 and plateau 420; minute 330 gives fromBedtime 450, past the plateau but inside the
    ''' night, so it is Morning with Fraction 0.5 and 30 minutes left.
    ''' </summary>
    Public Shared Function PhaseAt(ByVal minute As Double, ByVal evening As Integer, ByVal bedtime As Integer, ByVal wake As Integer, ByVal morning As Integer) As PhaseInfo
        Dim info As New PhaseInfo
        Dim eveningLen = Arc(evening, bedtime)
        Dim nightLen = Arc(bedtime, wake)
        Dim ramp = Math.Max(0, Math.Min(morning, nightLen))
        Dim plateau = nightLen - ramp
        Dim fromEvening = Arc(evening, minute)
        Dim fromBedtime = Arc(bedtime, minute)

        ' Each branch requires a positive length, so a zero-length span is skipped rather than
        ' divided by, and a minute that matches no branch falls through to Day.
        If eveningLen > 0 AndAlso fromEvening < eveningLen Then
            info.Phase = DayPhase.Evening
            info.Fraction = fromEvening / eveningLen
            info.MinutesLeft = CInt(Math.Ceiling(eveningLen - fromEvening))
        ElseIf plateau > 0 AndAlso fromBedtime < plateau Then
            info.Phase = DayPhase.Night
            info.Fraction = fromBedtime / plateau
            info.MinutesLeft = CInt(Math.Ceiling(nightLen - fromBedtime))
        ElseIf nightLen > 0 AndAlso fromBedtime < nightLen Then
            info.Phase = DayPhase.Morning
            info.Fraction = (fromBedtime - plateau) / ramp
            info.MinutesLeft = CInt(Math.Ceiling(nightLen - fromBedtime))
        Else
            info.Phase = DayPhase.Day
            Dim dayLen = Arc(wake, evening)
            info.Fraction = If(dayLen > 0, Arc(wake, minute) / dayLen, 0)
            info.MinutesLeft = CInt(Math.Ceiling(Arc(minute, evening)))
        End If

        Return info
    End Function

    Public Shared Function TintAt(ByVal minute As Double, ByVal evening As Integer, ByVal bedtime As Integer, ByVal wake As Integer, ByVal morning As Integer, ByVal colours As ScreenTint) As Tint
        Dim day As New Tint(colours.DayColour, colours.DayStrength)
        Dim night As New Tint(colours.NightColour, colours.NightStrength)
        Dim info = PhaseAt(minute, evening, bedtime, wake, morning)

        Select Case info.Phase
            Case DayPhase.Evening : Return Blend(day, night, info.Fraction)
            Case DayPhase.Night : Return night
            Case DayPhase.Morning : Return Blend(night, day, info.Fraction)
            Case Else : Return day
        End Select
    End Function

    ''' <summary>
    ''' Amount is clamped to [0, 1], so 0 returns a's values and 1 returns b's; channels are rounded
    ''' and FromArgb with three values yields an opaque colour.
    ''' </summary>
    Public Shared Function Blend(ByVal a As Tint, ByVal b As Tint, ByVal amount As Double) As Tint
        Dim t = Math.Max(0, Math.Min(1, amount))
        Dim mix As Func(Of Integer, Integer, Integer) = Function(x, y) CInt(Math.Round(x + (y - x) * t))
        Return New Tint(Color.FromArgb(mix(a.Colour.R, b.Colour.R), mix(a.Colour.G, b.Colour.G), mix(a.Colour.B, b.Colour.B)), a.Strength + (b.Strength - a.Strength) * t)
    End Function

    ''' <summary>
    ''' Evening and wake move by the same signed delta as bedtime, so the spans between them keep
    ''' their length; moving bedtime from 1320 to 60 gives delta -1260 and wake 360 becomes 540.
    ''' </summary>
    Public Shared Sub MoveBedtime(ByRef evening As Integer, ByRef bedtime As Integer, ByRef wake As Integer, ByVal newBedtime As Integer)
        Dim delta = Wrap(newBedtime) - bedtime
        bedtime = Wrap(newBedtime)
        evening = Wrap(evening + delta)
        wake = Wrap(wake + delta)
    End Sub

    Public Shared Function TrySetEvening(ByRef evening As Integer, ByVal bedtime As Integer, ByVal wake As Integer, ByVal newEvening As Integer) As Boolean
        newEvening = Wrap(newEvening)
        ' A start strictly inside the night is refused; a start equal to bedtime passes and gives
        ' a zero-length evening.
        If Arc(bedtime, newEvening) > 0 AndAlso Arc(bedtime, newEvening) < Arc(bedtime, wake) Then Return False
        ' With bedtime 1320, a request of 900 lies 420 minutes before bedtime, so it is moved to
        ' 960.
        If Arc(newEvening, bedtime) > MaxEvening Then newEvening = Wrap(bedtime - MaxEvening)
        If Arc(wake, newEvening) > Arc(wake, bedtime) Then Return False
        evening = newEvening
        Return True
    End Function

    Public Shared Function TrySetWake(ByVal evening As Integer, ByVal bedtime As Integer, ByRef wake As Integer, ByVal newWake As Integer) As Boolean
        newWake = Wrap(newWake)
        ' A wake strictly inside the evening is refused; any other value is accepted once the
        ' sleep cap is applied.
        If Arc(evening, newWake) > 0 AndAlso Arc(evening, newWake) < Arc(evening, bedtime) Then Return False
        If Arc(bedtime, newWake) > MaxSleep Then newWake = Wrap(bedtime + MaxSleep)
        wake = newWake
        Return True
    End Function

    Public Shared Sub Normalise(ByRef evening As Integer, ByRef bedtime As Integer, ByRef wake As Integer)
        bedtime = Wrap(bedtime)
        evening = Wrap(evening)
        wake = Wrap(wake)
        ' Sleep is capped first, because the evening test below uses the capped wake.
        If Arc(bedtime, wake) > MaxSleep Then wake = Wrap(bedtime + MaxSleep)
        If Arc(evening, bedtime) > MaxEvening OrElse Arc(wake, evening) > Arc(wake, bedtime) Then
            ' The evening start becomes bedtime minus the smaller of MaxEvening and the
            ' wake-to-bedtime span, so it cannot begin before wake.
            evening = Wrap(bedtime - Math.Min(MaxEvening, CInt(Math.Round(Arc(wake, bedtime)))))
        End If
    End Sub
End Class
