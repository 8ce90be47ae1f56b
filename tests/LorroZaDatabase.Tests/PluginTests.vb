Imports Sydatra.Core.Security
Imports LorroZa.Core.Plugins

''' <summary>
''' What the plugins keep, as PluginBase and the plugins read and write it: their record, found again by CustomID
''' and marked unregistered at each start, and their files with content and metadata, found by type and sub-type.
''' </summary>
Public Class PluginTests

    ''' <summary>
    ''' Each test instance calls this, but the database is installed only once.
    ''' </summary>
    Public Sub New()
        Installed.Init()
    End Sub

    <Fact>
    Public Sub APluginsRecordAndFilesAreSavedAndFound()
        Using CurrentUser.AsSystem()
            Dim pluginID As Guid
            Using New DataSession
                Dim plugin As New PluginData("test.plugin", "Test Plugin", New Version(1, 2, 3, 4)) With {.IsRegistered = True}
                plugin.SetSettings("<settings a=""1""/>")
                plugin.Persist()
                ' The Id is only read after Persist. It is the key that the file and every later
                ' lookup use.
                pluginID = plugin.Id
                ' The arguments are the owning plugin, the file name, a type ("template") and a
                ' sub-type ("sales"). Count and Exists later search by that type and sub-type.
                Dim file As New PluginFile(pluginID, "report.xml", "template", "sales")
                file.SetStringContent("<report/>")
                file.SetMetadata("<meta/>")
                file.Persist()
            End Using

            Using New DataSession
                ' Init runs in its own session, as at a start, before the record is read back in
                ' another session.
                PluginData.Init()
            End Using
            Using New DataSession
                Dim plugin = PluginData.Load("test.plugin")
                Assert.Equal(New Version(1, 2, 3, 4), plugin.Version)
                Assert.Equal("<settings a=""1""/>", plugin.GetSettings())
                Assert.False(plugin.IsRegistered)
                Assert.Contains(PluginData.List(), Function(p) p.Id = pluginID)

                Assert.Equal(1L, PluginFile.Count(pluginID, "template", "sales"))
                ' Exists without a sub-type finds the file by its type and name.
                Assert.True(PluginFile.Exists(pluginID, "template", "report.xml"))
                ' The same call with the sub-type "other" returns False, because the file was
                ' saved under "sales".
                Assert.False(PluginFile.Exists(pluginID, "template", "other", "report.xml"))
                Dim file = PluginFile.Load(pluginID, "template")
                Assert.Equal("<report/>", file.GetStringContent())
                Assert.Equal("meta", file.GetMetadataXML().Root.Name.LocalName)
                ' The delete is by plugin and type. The next session counts 0 to show that the
                ' delete was committed.
                PluginFile.DeleteFiles(pluginID, "template")
            End Using
            Using New DataSession
                Assert.Equal(0L, PluginFile.Count(pluginID, "template"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ResettingViewsPurgesTheTransientStatesTheMaskMatches()
        Using CurrentUser.AsSystem()
            Using New DataSession
                ' Both ids begin with a view number, 7 and 8. The mask "7.%" given to ResetViews
                ' is expected to match only the first.
                CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[Transient_State] ([ViewID], [ViewStateID]) VALUES (1, '7.%.%.1.*'), (1, '8.%.%.1.*')").ExecuteUpdate()
            End Using
            Using New DataSession
                LorroZa.Core.Queries.View.ResetViews("7.%")
            End Using
            Using New DataSession
                Dim left = CurrentSession.CreateSQLQuery("SELECT [ViewStateID] FROM [dbo].[Transient_State]").List(Of String)()
                ' The whole table is read, so this check holds only while Transient_State has no
                ' rows other than these two.
                Assert.Equal({"8.%.%.1.*"}, left)
            End Using
        End Using
    End Sub

End Class
