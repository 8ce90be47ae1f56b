Imports LorroZa.Core.Personalization

''' <summary>
''' Preferences as a user's stored XML gives them back, also when it was stored without some members.
''' </summary>
Public Class UserPreferencesTests

    <Fact>
    Public Sub StoredPreferencesWithoutTheRecentListsAndFolderMapCanStillBeUsed()
        Dim prefs = UserPreferences.FromXML("<Preferences xmlns=""http://schemas.example/v5.2/Core""><ScrollBarSize>20</ScrollBarSize></Preferences>")
        Assert.Empty(prefs.RecentEntities)
        Assert.Empty(prefs.RecentViews)
        Assert.Empty(prefs.LastViewedExplorerFolder)
    End Sub

End Class
