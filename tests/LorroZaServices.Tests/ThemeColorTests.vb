Imports LorroZa.Services.Themes

Public Class ThemeColorTests

    ''' <summary>The stylesheet's custom properties: a blank colour inherits, and a later colour replaces one of the same ID in any case.</summary>
    <Fact>
    Public Sub ColorsBuildCssDeclarations()
        Dim colors As New ThemeColorCollection()
        colors.Add(New ThemeColorDTO With {.ID = "accent", .Value = "#fff"})
        colors.Add(New ThemeColorDTO With {.ID = "Accent", .Value = " "})

        Assert.Single(colors)
        Assert.Equal("--Accent: inherit;", colors("accent").VarDef)
        Assert.Equal("var(--Accent)", colors("ACCENT").VarRef)
    End Sub

End Class
