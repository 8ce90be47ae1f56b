Imports Sydatra.Core.Security
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Settings

''' <summary>
''' Query palettes kept in the cache once the administrator sets the query cache's absolute expiration.
''' </summary>
Public Class PaletteCacheTests

    ''' <summary>
    ''' xUnit makes a new instance of the class for each fact, so this constructor runs before every
    ''' test. Installed.Init does its install only on the first call and returns at once after that.
    ''' </summary>
    Public Sub New()
        Installed.Init()
        QueryConfiguration.Init()
    End Sub

    <Fact>
    Public Sub APaletteLoadsWithAnAbsoluteExpirationSet()
        Using CurrentUser.AsSystem()
            Using New DataSession
                ' The setting is written and committed in its own session before the palette is
                ' loaded, so the load reads 600 as a value already stored.
                SystemSetting.SetIntegerValue("core.query.cache.absolute.expiration", 600)
            End Using
            Try
                Using New DataSession
                    Assert.NotNull(QueryPalette.Load("Tags.xml"))
                End Using
            Finally
                Using New DataSession
                    ' This runs in the Finally and in a fresh session, so 0 is restored even when
                    ' the load fails. Tests in this assembly run one at a time, so the next test
                    ' sees the setting as it was.
                    SystemSetting.SetIntegerValue("core.query.cache.absolute.expiration", 0)
                End Using
            End Try
        End Using
    End Sub

End Class
