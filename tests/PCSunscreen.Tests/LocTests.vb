Imports System.Reflection
Imports System.Text.RegularExpressions

Public Class LocTests
    <Fact>
    Public Sub ALabelFollowsTheLanguage()
        ' Loc's language is shared by every test, so each test that changes it sets English back
        ' in Finally.
        App.Run(Sub()
                    Dim label = Ui.Label("nav.colours")
                    Loc.SetLanguage(AppLanguage.French)
                    Try
                        Assert.Equal("Couleurs", label.Text)
                        Assert.Equal("fr", Loc.Culture.TwoLetterISOLanguageName)
                    Finally
                        Loc.SetLanguage(AppLanguage.English)
                    End Try
                    Assert.Equal("Colours", label.Text)
                End Sub)
    End Sub

    ' Jobs 17 and 10 (the top bar's language picker)
    <Fact>
    Public Sub ChoosingDeutschInTheTopBarTurnsEveryTextGermanAtOnceAndIsKeptForTheNextStart()
        App.Run(Sub() AppHost.ShowMainWindow("schedule"))
        ' The saved language is read before the test and restored in Finally, so the settings file
        ' ends as it began.
        Dim before = App.Run(Function() AppHost.Settings.Language)
        Try
            App.Run(Sub()
                        Dim f = AppHost.MainWindowIfCreated
                        ' Each screen is shown once so that all of their controls exist when the
                        ' texts are collected.
                        For Each id In {"colours", "settings", "help", "schedule"}
                            f.ShowScreen(id)
                        Next
                        Dim picker = App.Find(Of ThemedComboBox)(f.Controls.OfType(Of TopBar)().Single())
                        ' The picker lists each language in its own name, in this order.
                        Assert.Equal({"English", "Français", "Español", "Deutsch", "Italiano"}, picker.Items.Cast(Of String)())
                        picker.SelectedIndex = picker.Items.IndexOf("Deutsch")
                        Assert.Equal(AppLanguage.German, Loc.Language)
                        ' TryLoad reads the settings back, showing the choice was saved at once
                        ' and will be used at the next start.
                        Assert.Equal(AppLanguage.German, AppSettings.TryLoad().UiLanguage)

                        Dim english = Texts("en").Values, german = Texts("de")
                        Dim shown = AllTexts(f)
                        Assert.Contains(german("top.hide"), shown)
                        Assert.Contains(german("schedule.title"), shown)
                        ' No visible text may be an English text unless the same words are also a
                        ' German text.
                        Assert.Empty(shown.Where(Function(t) english.Contains(t) AndAlso Not german.ContainsValue(t)))
                    End Sub)
        Finally
            App.Run(Sub()
                        AppHost.Settings.Language = before
                        AppHost.SaveSettings()
                        ' This restores Loc from the restored settings rather than forcing
                        ' English.
                        Loc.SetLanguage(AppHost.Settings.UiLanguage)
                        AppHost.MainWindowIfCreated.Hide()
                    End Sub)
        End Try
    End Sub

    <Fact>
    Public Sub EveryTextIsInAllFiveLanguagesWithTheSameArguments()
        Dim english = Texts("en")
        For Each code In {"fr", "es", "de", "it"}
            Dim other = Texts(code)
            ' The sorted key lists must match, so a key missing from or added to any language
            ' fails.
            Assert.Equal(english.Keys.OrderBy(Function(k) k), other.Keys.OrderBy(Function(k) k))
            For Each key In english.Keys
                ' Each translation must use the same set of placeholders as the English text.
                Assert.True(Arguments(english(key)) = Arguments(other(key)), $"{code} {key}")
            Next
        Next
    End Sub

    <Fact>
    Public Sub AMissingTextFallsBackToEnglishThenToItsKey()
        App.Run(Sub()
                    ' TextsFor returns Loc's own cached dictionary, so a key added here is seen by
                    ' Loc.T. It is removed again in Finally.
                    Dim english = CType(GetType(Loc).GetMethod("TextsFor", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {AppLanguage.English}), Dictionary(Of String, String))
                    english("test.englishOnly") = "English only"
                    Loc.SetLanguage(AppLanguage.Italian)
                    Try
                        Assert.Equal("Impostazioni", Loc.T("nav.settings"))
                        Assert.Equal("English only", Loc.T("test.englishOnly"))
                        ' A key found in no language comes back unchanged.
                        Assert.Equal("test.nowhere", Loc.T("test.nowhere"))
                    Finally
                        english.Remove("test.englishOnly")
                        Loc.SetLanguage(AppLanguage.English)
                    End Try
                End Sub)
    End Sub

    <Fact>
    Public Sub ParseReadsCodesAndNamesInAnyCaseAndAnythingElseAsEnglish()
        For Each c In {("fr", AppLanguage.French), ("French", AppLanguage.French), ("GERMAN", AppLanguage.German), (" es ", AppLanguage.Spanish),
                       ("It", AppLanguage.Italian), ("de", AppLanguage.German), ("klingon", AppLanguage.English), ("", AppLanguage.English), (Nothing, AppLanguage.English)}
            Assert.Equal(c.Item2, Loc.Parse(c.Item1))
        Next
    End Sub

    <Fact>
    Public Sub OnChangeRunsAtOnceAndOnEachChangeButNotAfterItsControlIsDisposed()
        App.Run(Sub()
                    Dim runs = 0
                    Dim owner As New Label()
                    ' OnChange runs the action once at once, which is why runs is already 1.
                    Loc.OnChange(owner, Sub() runs += 1)
                    Assert.Equal(1, runs)
                    Try
                        Loc.SetLanguage(AppLanguage.Spanish)
                        Assert.Equal(2, runs)
                        owner.Dispose()
                        ' The disposed label is dropped by SetLanguage instead of being called, so
                        ' runs stays at 2.
                        Loc.SetLanguage(AppLanguage.French)
                        Assert.Equal(2, runs)
                    Finally
                        Loc.SetLanguage(AppLanguage.English)
                    End Try
                End Sub)
    End Sub

    ''' <summary>A language's texts as the program embeds them: key=text, \n a line break.</summary>
    Private Shared Function Texts(code As String) As Dictionary(Of String, String)
        Using reader As New IO.StreamReader(GetType(Loc).Assembly.GetManifestResourceStream($"Texts.{code}.txt"))
            ' Splitting on LF and trimming CR reads files with either line ending. A duplicated
            ' key makes ToDictionary throw, failing the test.
            Return reader.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).
                ToDictionary(Function(l) l.Substring(0, l.IndexOf("="c)), Function(l) l.Substring(l.IndexOf("="c) + 1).TrimEnd(ChrW(13)).Replace("\n", Environment.NewLine))
        End Using
    End Function

    Private Shared Function Arguments(text As String) As String
        ' The placeholders are reduced to a sorted, distinct list, so order and repeats do not
        ' matter. For example, "{1} of {0} {1}" gives "{0},{1}".
        Return String.Join(",", Regex.Matches(text, "\{\d+\}").Cast(Of Match)().Select(Function(m) m.Value).Distinct().OrderBy(Function(v) v))
    End Function

    ''' <summary>Every text a user can see in the window: controls, card titles, list items, tips and menus.</summary>
    Private Shared Function AllTexts(root As Control) As List(Of String)
        Dim all As New List(Of String)
        Dim controls As New List(Of Control) From {root}
        Dim i = 0
        ' The list grows while it is walked, collecting every descendant breadth first.
        Do While i < controls.Count
            controls.AddRange(controls(i).Controls.Cast(Of Control)())
            i += 1
        Loop
        For Each c In controls
            all.Add(c.Text)
            If TypeOf c Is Card Then all.Add(CType(c, Card).TitleText)
            If TypeOf c Is ComboBox Then all.AddRange(CType(c, ComboBox).Items.Cast(Of Object)().Select(Function(o) o.ToString()))
            ' Tool tips and menus live in private fields, so they are found by reflection. Each
            ' tool tip is asked for the tip of every collected control.
            For Each field In c.GetType().GetFields(BindingFlags.NonPublic Or BindingFlags.Instance)
                Dim value = field.GetValue(c)
                If TypeOf value Is ToolTip Then all.AddRange(controls.Select(Function(x) CType(value, ToolTip).GetToolTip(x)))
                If TypeOf value Is ToolStrip Then all.AddRange(CType(value, ToolStrip).Items.Cast(Of ToolStripItem)().Select(Function(x) x.Text))
            Next
        Next
        ' Empty texts are dropped, since many containers have no text.
        Return all.Where(Function(t) t <> "").ToList()
    End Function
End Class
