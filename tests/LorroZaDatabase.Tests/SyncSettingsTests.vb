Imports Sydatra.Core.Security
Imports LorroZa.Core.Security

''' <summary>
''' A directory domain's synchronisation settings as the sync service keeps them: saved with their defaults, then
''' found by the domain's name whatever its case, and listed for the sync task.
''' </summary>
Public Class SyncSettingsTests

    Public Sub New()
        Installed.Init()
    End Sub

    <Fact>
    Public Sub ADomainsSettingsAreFoundByItsName()
        Using CurrentUser.AsSystem()
            Using New DataSession
                Assert.False(SyncSettings.Exists("corp.example"))
                Dim settings As New SyncSettings("Corp.Example") With {.HostName = "127.0.0.1", .UserSyncAtLogin = True}
                settings.Persist()
            End Using

            Using New DataSession
                Assert.True(SyncSettings.Exists("CORP.EXAMPLE"))
                Dim settings = SyncSettings.Load("corp.example")
                Assert.Equal("sAMAccountName=[name]", settings.UserFilter)
                Assert.Equal(389, settings.HostPort)
                Assert.True(settings.UserSyncAtLogin)
                Assert.False(settings.HasPassword)
                Assert.Contains(SyncSettings.List(), Function(s) s.DomainName = "Corp.Example")
            End Using
        End Using
    End Sub

End Class
