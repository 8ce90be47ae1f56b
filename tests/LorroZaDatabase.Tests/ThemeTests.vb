Imports Sydatra.Core.Security
Imports LorroZa.Core.Themes

''' <summary>
''' The colour themes as the theme service keeps them: the built-in default that the install seeds, a theme found
''' by its name whatever its case, and the default handed on when another theme becomes it.
''' </summary>
Public Class ThemeTests

    Public Sub New()
        Installed.Init()
    End Sub

    <Fact>
    Public Sub AThemeIsFoundByNameAndTakesOverTheDefault()
        Using CurrentUser.AsSystem()
            Using New DataSession
                Dim builtIn = Theme.LoadDefault()
                Assert.Equal("Default", builtIn.Name)
                Assert.True(builtIn.IsBuiltIn)
                Assert.False(Theme.Exists("Ocean"))

                Dim ocean As New Theme("Ocean", "Blue and green") With {.EditorTheme = "default", .IsDark = True}
                ocean.SetColors(ThemeColorValues.Parse("primary:#004466;accent:#00aa88;"))
                ocean.SetState(asDefault:=True, asEnabled:=True)
                ocean.Persist()
            End Using

            Using New DataSession
                Assert.True(Theme.Exists("OCEAN"))
                Dim ocean = Theme.Load("ocean")
                Assert.Equal("#00aa88", ocean.Colors("accent"))
                Assert.Same(ocean, Theme.LoadDefault())
                Assert.False(Theme.Load("default").IsDefault)
                Assert.Equal({"Default", "Ocean"}, Theme.ListEnabled().Select(Function(t) t.Name))

                ' The built-in theme is the default again, as a fresh install has it.
                Theme.Load("Default").SetState(asDefault:=True, asEnabled:=True)
                ocean.Delete()
            End Using
        End Using
    End Sub

End Class
