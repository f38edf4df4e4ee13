Option Strict On
Option Explicit On
Option Infer On

Imports System.Globalization
Imports Microsoft.Win32

''' <summary>
''' Brings over the settings of the original Windows program, so that someone
''' upgrading this app has their usual settings back. This class never writes
''' to the old setting stores; it only reads and translates.
''' </summary>
Public NotInheritable Class LegacyImport

    ''' <summary>
    ''' This is the key Visual Basic's SaveSetting uses for app "SunScreen", section "Control".
    ''' </summary>
    Private Const RegistryPath As String = "Software\VB and VBA Program Settings\SunScreen\Control"

    Private Sub New()
    End Sub

    ''' <summary>The classic program's settings files, in the order they are checked.</summary>
    Private Shared ReadOnly Property IniFiles As String()
        Get
            Dim folder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            ' Order matters: the first file whose [SETTINGS] section has SleepA1 wins.
            Return New String() {
                IO.Path.Combine(folder, "SunScreen", "CONFIG.INI"),
                IO.Path.Combine(folder, "PC SunScreen", "CONFIG.INI")}
        End Get
    End Property

    ''' <summary>
    ''' Settings from the classic program, when it has been run on this
    ''' computer, translated into our own settings format. Nothing when there is
    ''' nothing to bring over.
    ''' </summary>
    Public Shared Function TryImportSettings() As AppSettings
        Try
            ' The ini is preferred; the registry is only read when no ini qualifies.
            Dim values = ReadIni(), source As String = "CONFIG.INI"
            ' Both statements belong to the single-line If, so source changes only when the
            ' registry is actually used.
            If values Is Nothing Then values = ReadRegistry() : source = "registry"
            If values Is Nothing OrElse values.Count = 0 Then Return Nothing
            Dim imported = Convert(values)
            If imported IsNot Nothing Then Log.Info($"Settings imported from the previous version ({source})")
            Return imported
        Catch ex As Exception
            Log.Error("LegacyImport", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The [SETTINGS] section of the classic program's CONFIG.INI, when one
    ''' holds its settings. Nothing when there is no such ini.
    ''' </summary>
    Private Shared Function ReadIni() As Dictionary(Of String, String)
        For Each file In IniFiles
            If Not IO.File.Exists(file) Then Continue For
            Dim settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim section As String = ""
            For Each row In IO.File.ReadAllLines(file)
                Dim line = row.Trim()
                ' Keys before the first section header are ignored, since the empty section name
                ' never equals SETTINGS.
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    section = line.Trim("["c, "]"c)
                ElseIf section.Equals("SETTINGS", StringComparison.OrdinalIgnoreCase) AndAlso line.Contains("="c) Then
                    ' The split is at the first "=", so values may contain "=". A repeated key
                    ' keeps its last value.
                    Dim divider = line.IndexOf("="c)
                    settings(line.Substring(0, divider).Trim()) = line.Substring(divider + 1).Trim()
                End If
            Next
            ' A file without SleepA1 is skipped and the next one is tried.
            If settings.ContainsKey("SleepA1") Then Return settings
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' As an alternative, the registry key where the classic program kept its
    ''' settings. Nothing when there is no key or it holds no settings.
    ''' </summary>
    Private Shared Function ReadRegistry() As Dictionary(Of String, String)
        Using key = Registry.CurrentUser.OpenSubKey(RegistryPath, writable:=False)
            If key Is Nothing Then Return Nothing
            Dim settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each name In key.GetValueNames()
                ' Every value type is turned into text, and a missing value becomes "".
                settings(name) = If(key.GetValue(name)?.ToString(), "")
            Next
            Return If(settings.ContainsKey("SleepA1"), settings, Nothing)
        End Using
    End Function

    ''' <summary>Translates the old settings into the new setup; values that are missing keep their defaults.</summary>
    Private Shared Function Convert(v As Dictionary(Of String, String)) As AppSettings
        Dim settings = AppSettings.CreateDefault()
        Dim sleep = Angle(v, "SleepA1"), evening = Angle(v, "EveningA1"), wake = Angle(v, "WakeA1")
        ' The schedule is taken only when a bedtime exists. A missing evening or wake angle keeps
        ' the default.
        If sleep IsNot Nothing Then
            Dim eveningStart As Integer = If(evening, settings.EveningStart)
            Dim bed As Integer = sleep.Value
            Dim wakeStart As Integer = If(wake, settings.WakeTime)
            DaylightSchedule.Normalise(eveningStart, bed, wakeStart)
            settings.EveningStart = eveningStart
            settings.Bedtime = bed
            settings.WakeTime = wakeStart
        End If
        ' Each screen of the old program had a filter switch, colours and opacities.
        settings.Screens.Clear()
        ' Three entries are always built, whatever the number of monitors.
        For index = 1 To 3
            Dim tint As New ScreenTint()
            Dim n = Number(v, $"DayCol{index}")
            If n IsNot Nothing Then tint.DayColour = ColourMath.FromVb(CLng(n.Value))
            n = Number(v, $"NightCol{index}")
            If n IsNot Nothing Then tint.NightColour = ColourMath.FromVb(CLng(n.Value))
            n = Number(v, $"DayTransp{index}")
            ' The old program stored transparency, so strength is its inverse: transparency 30
            ' gives strength 70.
            If n IsNot Nothing Then tint.DayStrength = CInt(100.0R - n.Value)
            n = Number(v, $"NightTransp{index}")
            If n IsNot Nothing Then tint.NightStrength = CInt(100.0R - n.Value)
            Dim filter As String = Nothing
            If v.TryGetValue($"Showfilter{index}", filter) AndAlso filter <> "" Then
                ' "1", "-1" (VB's True) and "True" mean on; any other non-blank value means off.
                tint.Enabled = (filter = "1" OrElse filter = "-1" OrElse filter.Equals("True", StringComparison.OrdinalIgnoreCase))
            End If
            tint.Clamp()
            settings.Screens.Add(tint)
        Next
        ' Only attached screens are compared, at most three and at least one.
        Dim screenCount = Math.Max(1, Math.Min(3, Screen.AllScreens.Length))
        Dim first = settings.Screens(0)
        ' ToArgb compares only the colour value, so a named colour and the same ARGB colour count
        ' as equal.
        settings.SameOnAllScreens = settings.Screens.Take(screenCount).All(Function(t) t.DayColour.ToArgb() = first.DayColour.ToArgb() AndAlso t.NightColour.ToArgb() = first.NightColour.ToArgb() AndAlso t.DayStrength = first.DayStrength AndAlso t.NightStrength = first.NightStrength)
        ' An all-off filter was a problem of the old program, not something a user chose.
        If settings.Screens.Take(screenCount).All(Function(t) Not t.Enabled) Then settings.Screens(0).Enabled = True
        ' FillMissing clamps the three entries again and normalises the schedule.
        settings.FillMissing()
        Return settings
    End Function

    ''' <summary>A number value read as a number, or Nothing when missing, blank or unreadable.</summary>
    Private Shared Function Number(v As Dictionary(Of String, String), key As String) As Double?
        Dim text As String = Nothing
        If Not v.TryGetValue(key, text) OrElse String.IsNullOrWhiteSpace(text) Then Return Nothing
        ' A decimal comma is read as a point, so "0,5" gives 0.5.
        text = text.Trim().Replace(","c, "."c)
        Dim value As Double
        Return If(Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, value), CType(value, Double?), Nothing)
    End Function

    ''' <summary>The older angle - kept in radians, full circle 2*Pi - read as our own minutes after midnight, rounded to 5 minutes.</summary>
    Private Shared Function Angle(v As Dictionary(Of String, String), key As String) As Integer?
        Dim radians = Number(v, key)
        If radians Is Nothing Then Return Nothing
        ' The Pi/2 offset puts angle 0 at 06:00: (0 + Pi/2) / 2Pi * 1440 = 360. Pi/2 gives 720,
        ' which is noon.
        Dim minutes = DaylightSchedule.MinutesPerDay * (radians.Value + Math.PI / 2.0R) / (2.0R * Math.PI)
        ' Rounds to the nearest 5 minutes, ties to even: 362.5 / 5 = 72.5 rounds to 72, giving
        ' 360.
        Return DaylightSchedule.Wrap(CInt(Math.Round(minutes / 5.0R) * 5.0R))
    End Function
End Class
