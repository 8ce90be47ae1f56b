Imports Sydatra.Core.Internals
Imports Sydatra.Core.Security
Imports Sydatra.Data
Imports LorroZa.Core.Rules.Internals

''' <summary>
''' Product rules run by EntityRuleEngine on entities stored in the installed database: the entity query of
''' for-each-entity, the terms that read each entity and its parent, and the check of the entity types that
''' a rule names.
''' </summary>
Public Class StoredEntityRuleTests

    ''' <summary>
    ''' Init installs the test database only once under a lock, then makes the session factory.
    ''' </summary>
    Public Sub New()
        Installed.Init()
    End Sub

    ''' <summary>
    ''' Compiles the script in a rules root and executes it on a fresh context with default
    ''' arguments, returning the context for its Alerts.
    ''' </summary>
    Private Shared Function Run(script As String) As EntityContext
        Dim rules = EntityRuleEngine.Instance.Compile(New RuleSource(Nothing, "test", "<rules>" & script & "</rules>"))
        Dim ctx As New EntityContext(New EntityContextArgs())
        rules.Execute(ctx)
        Return ctx
    End Function

    <Fact>
    Public Sub ForEachEntityRunsOnTheEntitiesItsSelectFindsAndReadsTheirParents()
        Using CurrentUser.AsSystem()
            Using New DataSession
                ' Seeds a type and three entities with raw SQL. The parent of Acme Europe is found
                ' by the name Acme through a subquery, and Globex gives the filter an entity to
                ' leave out.
                For Each stmt In {
                    "INSERT INTO [dbo].[Entity_Type] ([CustomID], [Name], [Icon], [IsExplorable]) VALUES ('test.customer', 'Customer', 'customer', 1)",
                    "INSERT INTO [dbo].[Entity] ([EntityTypeID], [Name]) SELECT [EntityTypeID], 'Acme' FROM [dbo].[Entity_Type] WHERE [CustomID] = 'test.customer'",
                    "INSERT INTO [dbo].[Entity] ([EntityTypeID], [Name]) SELECT [EntityTypeID], 'Globex' FROM [dbo].[Entity_Type] WHERE [CustomID] = 'test.customer'",
                    "INSERT INTO [dbo].[Entity] ([EntityTypeID], [ParentID], [Name]) SELECT [EntityTypeID], (SELECT [EntityID] FROM [dbo].[Entity] WHERE [Name] = 'Acme'), 'Acme Europe' FROM [dbo].[Entity_Type] WHERE [CustomID] = 'test.customer'"}
                    CurrentSession.CreateSQLQuery(stmt).ExecuteUpdate()
                Next
            End Using

            ' The rules run in a new session, after the seeding session's block has ended.
            Using New DataSession
                ' Contains "Acme" picks Acme and Acme Europe, and descending by name puts Acme
                ' Europe first. Use with depth 1 reads the parent's name, and coalesce gives "-"
                ' for Acme, which has no parent.
                Dim ctx = Run("<for-each-entity type=""test.customer"" global=""true"">
                                 <select>
                                   <where><contains><entity get=""name""/><string value=""Acme""/></contains></where>
                                   <order-by><entity get=""name"" direction=""Descending""/></order-by>
                                 </select>
                                 <alert text=""{0} in {1}""><ent-name/><coalesce><use depth=""1""><ent-name/></use><string value=""-""/></coalesce></alert>
                               </for-each-entity>")

                Assert.Equal({"Acme Europe in Acme", "Acme in -"}, ctx.Alerts)
            End Using

            Using New DataSession
                ' The type list is split on the comma and each name is checked, so the one that is
                ' not stored fails the run.
                Dim ex = Assert.ThrowsAny(Of RuleException)(Sub() Run("<for-each-entity type=""test.customer,test.supplier""><log text=""x""/></for-each-entity>"))
                Assert.Contains("Entity Type not found: test.supplier", ex.Message)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub UserDataKeepsANameWithADotAcrossWritesAndReads()
        Using CurrentUser.AsSystem()
            Using New DataSession
                ' Two writes go to the same key whose name holds a dot, and the read afterwards
                ' returns the last value written.
                Dim ctx = Run("<set><user-data name=""ui.theme""><id text=""admin""/></user-data><string value=""light""/></set>
                               <set><user-data name=""ui.theme""><id text=""admin""/></user-data><string value=""dark""/></set>
                               <alert text=""{0}""><user-data name=""ui.theme""><id text=""admin""/></user-data></alert>")

                Assert.Equal({"dark"}, ctx.Alerts)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub IsUserTakesTheUserFromItsIdTerm()
        Using CurrentUser.AsSystem()
            Using New DataSession
                ' The condition holds because the id term names the admin user.
                Dim ctx = Run("<if><condition><is-user><id text=""admin""/></is-user></condition><then><alert text=""user""/></then></if>")

                Assert.Equal({"user"}, ctx.Alerts)
            End Using
        End Using
    End Sub

End Class
