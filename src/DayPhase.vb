''' <summary>
''' Explicit integer values keep each member's number fixed even if the members are reordered.
''' </summary>
Public Enum DayPhase As Integer
    Day = 0
    Evening = 1
    Night = 2
    Morning = 3
End Enum

Public Enum PreviewKind As Integer
    None = 0
    Time = 1
    Day = 2
    Night = 3
End Enum

Public Structure PhaseInfo
    Public Phase As DayPhase
    ' 0..1 across that phase (0 at its start)
    Public Fraction As Double
    ' whole minutes until the next phase begins
    Public MinutesLeft As Integer
End Structure
