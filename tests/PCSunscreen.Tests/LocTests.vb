Public Class LocTests
    <Fact>
    Public Sub ALabelFollowsTheLanguage()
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
End Class
