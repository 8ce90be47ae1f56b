Imports Sydatra.Core.Security
Imports LorroZa.Services.Personalization
Imports LorroZa.Services.Security
Imports PC = LorroZa.Core.Security

''' <summary>
''' A user's preferences through the personalization service's client, as the preferences editor loads and saves them.
''' </summary>
Public Class PersonalizationServiceTests

    Public Sub New()
        Server.Init()
    End Sub

    ''' <summary>
    ''' The saved preferences carry the user's ID; one that names another user leaves that user's preferences as they were.
    ''' </summary>
    <Fact>
    Public Sub PreferencesSavedWithAnotherUsersIDLeaveThatUsersPreferences()
        Dim name = "prf" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim adminID, userID As Integer
        Using CurrentUser.AsUser("admin")
            userID = New UserServiceClient().AddUser(New UserDTO With {.Name = name, .Email = name & "@example.test"}).Data.Value
            Using New DataSession
                adminID = PC.User.LoadByName("admin").Id
            End Using
        End Using
        Dim client As New PersonalizationServiceClient()
        Dim before = client.LoadPreferences(adminID).Data.ScrollBarSize

        Using CurrentUser.AsUser(name)
            Dim prefs = client.LoadPreferences(userID).Data
            prefs.UserID = adminID
            prefs.ScrollBarSize = before + 7
            client.SavePreferences(prefs)
        End Using

        Assert.Equal(before, client.LoadPreferences(adminID).Data.ScrollBarSize)
    End Sub

End Class
