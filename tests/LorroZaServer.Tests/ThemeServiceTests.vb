Imports System.Threading
Imports Sydatra.Core.Security
Imports Sydatra.Data
Imports Sydatra.Server.Services.Tasks
Imports LorroZa.Core.Themes
Imports LorroZa.Services.Themes

''' <summary>
''' The installation's colours through the clients of LorroZaServices, on the installed database.
''' </summary>
Public Class ThemeServiceTests

    Public Sub New()
        ' Starts the shared server once (see Server.Init); later calls only recheck the stored
        ' failure.
        Server.Init()
    End Sub

    <Fact>
    Public Sub ABrandingColourIsSavedAndReadBack()
        Using CurrentUser.AsUser("admin")
            ' Each call goes through a new client, and the colours are keyed by ID; "brand-1" must
            ' be among those the installed database holds.
            Dim loaded = New ColorServiceClient().LoadBrandingColors()
            Assert.False(loaded.HasError, loaded.Error?.Message)
            Dim colors = loaded.Data
            colors("brand-1").Value = "#123456"
            Dim saved = New ColorServiceClient().SaveBrandingColors(colors)
            Assert.False(saved.HasError, saved.Error?.Message)

            ' A fresh load through a new client must return the saved value. The change stays in
            ' the shared database for later tests.
            Assert.Equal("#123456", New ColorServiceClient().LoadBrandingColors().Data("brand-1").Value)
        End Using
    End Sub

    <Fact>
    Public Sub AnExportedThemeIsImportedUnderANewName()
        Using CurrentUser.AsUser("admin")
            Dim source As Theme
            ' The default theme is read in its own session; after the session closes, only its Id,
            ' EditorTheme and IsDark are used.
            Using New DataSession
                source = Theme.LoadDefault()
            End Using
            Dim exported = New ThemeServiceClient().ExportTheme(source.Id)
            Assert.False(exported.HasError, exported.Error?.Message)

            ' The import runs as a task on the exported file's path; the test waits for it to
            ' finish and checks that it did not fail before looking for the theme.
            Dim task = New ThemeServiceClient().ImportTheme(New ThemeImportRequest With {.FilePath = exported.Data.FilePath, .ThemeName = "Imported Default"}).Data
            Assert.True(SpinWait.SpinUntil(Function() Not ServiceTask.IsTaskActive(task.TaskID), 15000))
            Assert.False(ServiceTask.GetTask(task.TaskID).GetTaskStatus().Failed)

            Using New DataSession
                ' The theme is saved as "Imported Default" but looked up here as "imported
                ' default", so this load must match the name regardless of case.
                Dim imported = Theme.Load("imported default")
                ' A new Id with the same editor theme and dark flag shows a copy was made, not the
                ' source overwritten.
                Assert.NotEqual(source.Id, imported.Id)
                Assert.Equal(source.EditorTheme, imported.EditorTheme)
                Assert.Equal(source.IsDark, imported.IsDark)
            End Using
        End Using
    End Sub

End Class
