Imports Sydatra.Core.Security
Imports LorroZa.Services.Themes

''' <summary>
''' The installation's colours through the clients of 005, on the installed database.
''' </summary>
Public Class ThemeServiceTests

    Public Sub New()
        Server.Init()
    End Sub

    <Fact>
    Public Sub ABrandingColourIsSavedAndReadBack()
        Using CurrentUser.AsUser("admin")
            Dim loaded = New ColorServiceClient().LoadBrandingColors()
            Assert.False(loaded.HasError, loaded.Error?.Message)
            Dim colors = loaded.Data
            colors("brand-1").Value = "#123456"
            Dim saved = New ColorServiceClient().SaveBrandingColors(colors)
            Assert.False(saved.HasError, saved.Error?.Message)

            Assert.Equal("#123456", New ColorServiceClient().LoadBrandingColors().Data("brand-1").Value)
        End Using
    End Sub

End Class
