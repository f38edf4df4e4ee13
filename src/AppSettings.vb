Option Strict On
Option Explicit On
Option Infer On

Imports System.Text.Json.Serialization

''' <summary>
''' Everything we remember between runs. This is a plain container: the
''' <c>System.Text.Json</c> serialiser reads and writes whatever public
''' properties it can see here, so every one of them must stay a simple,
''' readable type (numbers, text, lists, Booleans).
''' New setting = one new property below.
''' </summary>
Public NotInheritable Class AppSettings
    ''' <summary>The strongest opacity (percent) the slider allows.</summary>
    Public Const MaxStrength As Integer = 70

    ' --- appearance ---
    Public Property Theme As ThemeMode = ThemeMode.Light
    ''' <summary>The language code, e.g. "en". Blank means "ask the system".</summary>
    Public Property Language As String = ""
    Public Property NavCollapsed As Boolean
    ''' <summary>Window size and place. Empty means "just centre it".</summary>
    Public Property WindowBounds As Rectangle = Rectangle.Empty
    Public Property LastScreen As String = "schedule"

    ' --- the tint behaviour ---
    Public Property IsOn As Boolean = True
    ''' <summary>When evening starts - minutes after midnight.</summary>
    Public Property EveningStart As Integer = DaylightSchedule.DefaultEvening
    ''' <summary>
    ''' Times are minutes after midnight: 1020 is 17:00, 1320 is 22:00 and 360 is 06:00.
    ''' </summary>
    Public Property Bedtime As Integer = DaylightSchedule.DefaultBedtime
    Public Property WakeTime As Integer = DaylightSchedule.DefaultWake
    ''' <summary>How long the morning fade-out takes, in minutes.</summary>
    Public Property MorningMinutes As Integer = DaylightSchedule.DefaultMorning
    ''' <summary>True = one colour applies to every screen.</summary>
    Public Property SameOnAllScreens As Boolean = True
    ''' <summary>One entry per screen. [0] is the first screen.</summary>
    Public Property Screens As List(Of ScreenTint) = New List(Of ScreenTint)
    ''' <summary>
    ''' Quick fingerprint of the monitor layout the settings were made for.
    ''' </summary>
    Public Property ScreenSignature As String = ""

    ' --- app behaviour ---
    Public Property StartMinimised As Boolean
    Public Property CloseToTray As Boolean = True
    Public Property HotkeysEnabled As Boolean = True
    Public Property TrayTipShown As Boolean
    Public Property FirstRunDone As Boolean

    ' --- updates ---
    Public Property UpdateCheckAtStart As Boolean = True
    ''' <summary>The latest version the user has chosen to stop being nagged about.</summary>
    Public Property UpdateSkipVersion As String = ""
    ''' <summary>Where updates are looked for.</summary>
    Public Property UpdateUrl As String = ""

    ' --- "Publish updates" ---
    ''' <summary>The source folder remembered for the Publish updates page.</summary>
    Public Property PublishSolutionFolder As String = ""

    ''' <summary>The staging folder remembered for the Publish updates page.</summary>
    Public Property PublishOutputFolder As String = ""

    ''' <summary>
    ''' The tint for screen <paramref name="index"/>, growing the list with
    ''' copies of the first settings as needed.
    ''' </summary>
    Public Function ScreenAt(index As Integer) As ScreenTint
        ' Grows the list up to and including index, so ScreenAt(2) on a one-entry list adds two
        ' entries. A negative index adds nothing and then throws.
        Do While Screens.Count <= index
            Dim copy As New ScreenTint()
            ' New screens start with the first screen's colours. Only when the list is empty does
            ' the entry keep the ScreenTint defaults.
            If Screens.Count > 0 Then copy.CopyColoursFrom(Screens(0))
            Screens.Add(copy)
        Loop
        Return Screens(index)
    End Function

    ''' <summary>The colour for a screen, allowing for the "same everywhere" tick box.</summary>
    Public Function ColoursFor(index As Integer) As ScreenTint
        ' With the tick box set, only entry 0 is read and the list is not grown for index.
        Return If(SameOnAllScreens, ScreenAt(0), ScreenAt(index))
    End Function

    ''' <summary>
    ''' The language actually in use: the one we saved, or one matching the
    ''' language of this computer's system.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property UiLanguage As AppLanguage
        Get
            ' A blank or whitespace value picks the system language each time it is read and
            ' leaves Language unchanged.
            If String.IsNullOrWhiteSpace(Language) Then Return DefaultLanguage()
            Return Loc.Parse(Language)
        End Get
    End Property

    Private Shared Function DefaultLanguage() As AppLanguage
        ' Only these four languages are matched; every other system language gets English.
        Select Case Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName
            Case "fr" : Return AppLanguage.French
            Case "es" : Return AppLanguage.Spanish
            Case "de" : Return AppLanguage.German
            Case "it" : Return AppLanguage.Italian
            Case Else : Return AppLanguage.English
        End Select
    End Function

    Public Shared ReadOnly Property SettingsFolder As String
        Get
            Return IO.Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                "PC Sunscreen")
        End Get
    End Property

    Public Shared ReadOnly Property SettingsFile As String
        Get
            Return IO.Path.Combine(SettingsFolder, "Settings.json")
        End Get
    End Property

    ''' <summary>
    ''' The saved settings, or Nothing to start fresh. A read problem or damaged
    ''' file sets the broken file to one side and gives us nothing to work with -
    ''' losing a few settings is far better than the app refusing to open.
    ''' </summary>
    Public Shared Function TryLoad() As AppSettings
        ' A missing file means a first run, so nothing is set aside.
        If Not IO.File.Exists(SettingsFile) Then Return Nothing
        Try
            Dim loaded = SettingsJson.Read(Of AppSettings)(IO.File.ReadAllText(SettingsFile))
            ' A file holding only a JSON null gives Nothing without being set aside.
            If loaded Is Nothing Then Return Nothing
            ' Properties absent from an older file keep their initialiser values; FillMissing then
            ' repairs nulls and out-of-range numbers.
            loaded.FillMissing()
            Return loaded
        Catch ex As Exception
            ' Any failure, whether reading or parsing, moves the file away so the next save starts
            ' clean.
            SettingsJson.SetAsideDamagedFile(SettingsFile, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>The out-of-the-box settings - the ones that greet a first user.</summary>
    Public Shared Function CreateDefault() As AppSettings
        Dim fresh As New AppSettings()
        fresh.FillMissing()
        Return fresh
    End Function

    ''' <summary>
    ''' Sets any blank or not-yet-written value (including anything missing from
    ''' an older settings file) to its default, and clears out nonsense numbers.
    ''' </summary>
    Public Sub FillMissing()
        If Screens Is Nothing Then Screens = New List(Of ScreenTint)()
        ' Null entries must go before ScreenAt and Clamp, which would otherwise act on Nothing.
        Screens.RemoveAll(Function(t) t Is Nothing)
        ' Guarantees Screens(0) exists, so callers may always use index 0.
        ScreenAt(0)
        For Each tint In Screens
            tint.Clamp()
        Next
        DaylightSchedule.Normalise(EveningStart, Bedtime, WakeTime)
        ' Limits the fade to 0..720 minutes, so 900 becomes 720 and -5 becomes 0.
        MorningMinutes = Math.Max(0, Math.Min(720, MorningMinutes))
        ' A number stored in the file that matches no ThemeMode member falls back to Light.
        If Not [Enum].IsDefined(GetType(ThemeMode), Theme) Then Theme = ThemeMode.Light
        ' Only "colours" and "schedule" are valid; anything else, Nothing included, becomes
        ' "schedule".
        If LastScreen <> "colours" Then LastScreen = "schedule"
        ' Explicit JSON nulls become empty text, so callers never see Nothing here.
        If UpdateSkipVersion Is Nothing Then UpdateSkipVersion = ""
        If UpdateUrl Is Nothing Then UpdateUrl = ""
        If PublishSolutionFolder Is Nothing Then PublishSolutionFolder = ""
        If PublishOutputFolder Is Nothing Then PublishOutputFolder = ""
    End Sub

    Public Sub Save()
        SettingsJson.WriteFileSafely(SettingsFile, SettingsJson.Write(Me))
    End Sub
End Class
